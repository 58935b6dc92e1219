Imports System.Drawing
Imports System.Windows.Forms
Imports OblaTec.BW2Browser.Forms

''' <summary>
''' Checks the default skin: that the client finds it and draws with it, field colours by state,
''' button shading, scroll bar and splitter geometry, and image and menu item lookups.
''' </summary>
Public Class DefaultSkinTests

    ''' <summary>
    ''' The shared application is started before the skin is built. Each call returns a new skin, so
    ''' a colour set in one test does not reach another.
    ''' </summary>
    Private Shared Function NewSkin() As BW2DefaultSkin
        AppFixture.App()
        Return New BW2DefaultSkin()
    End Function

    ''' <summary>
    ''' Draws into a fresh memory bitmap through the client's Drawing class and returns a copy.
    ''' </summary>
    Private Shared Function Paint(ByVal size As Size, ByVal action As Action(Of OblaTec.BW2Browser.Forms.Drawing)) As Bitmap
        ' The 1 by 1 bitmap only supplies the graphics the session starts on. Drawing goes to the
        ' session's own surface of the given size, cleared black so any pixel the action paints
        ' shows as not black.
        Using parent As New Bitmap(1, 1), pg As Graphics = Graphics.FromImage(parent)
            Using draw As New OblaTec.BW2Browser.Forms.Drawing(Color.FromArgb(130, 160, 186))
                draw.StartSession(pg, Point.Empty, size)
                draw.GetGraphics().Clear(Color.Black)
                action(draw)
                draw.EndSession()
                ' The copy is taken while the Drawing is still alive, before its Using block
                ' disposes it.
                Return New Bitmap(draw.GetBitmap())
            End Using
        End Using
    End Function

    <Fact>
    Public Sub ClientFindsTheDefaultSkinByNameAndDrawsWithIt()
        AppFixture.App()
        Dim skin As OblaTec.BW2Browser.Skin.BW2Skin = OblaTec.BW2Browser.Skin.BW2Skin.Instance
        ' InitComplete is called before ControlSkin and FormSkin are read.
        skin.InitComplete()

        Assert.Equal("OblaTec.BW2Browser.Skin.BW2DefaultSkin", skin.ControlSkin.GetType().FullName)
        Assert.Equal("OblaTec.BW2Browser.Skin.BW2FormSkin", skin.FormSkin.GetType().FullName)
        ' The form skin holds the very same control skin object, not a second instance.
        Assert.Same(skin.ControlSkin, skin.FormSkin.ControlSkin)

        Using bmp As Bitmap = Paint(New Size(60, 24), Sub(d) skin.ControlSkin.DrawButton(d, New Rectangle(0, 0, 60, 24), OblaTec.BW2Browser.Skin.ControlState.Normal))
            ' 30,12 is the centre of the 60 by 24 button, so a pixel there that is not black shows
            ' the button was painted.
            Assert.NotEqual(Color.Black.ToArgb(), bmp.GetPixel(30, 12).ToArgb())
        End Using

        Using bmp As New Bitmap(200, 30)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.Black)
                skin.FormSkin.DrawTitleBar(g, New Rectangle(0, 0, 200, 22), "Title", "", True, 1, FormWindowState.Normal)
                skin.FormSkin.DrawButton(g, New Rectangle(180, 3, 16, 16), TitleBarButtonKey.Cross, TitleBarButtonState.Normal, True, FormWindowState.Normal)
            End Using
            ' Row 2 at x 100 lies inside the 22-pixel-high title bar and away from the cross
            ' button at x 180; it is expected to be white.
            Assert.Equal(Color.White.ToArgb(), bmp.GetPixel(100, 2).ToArgb())
        End Using
    End Sub

    ''' <summary>
    ''' Normal gives white and Focus a pale yellow, Disabled and ROnly take the container colour,
    ''' and RequiresCorrection together with Focus gives a pale red, so correction wins over focus.
    ''' </summary>
    <Theory>
    <InlineData(OblaTec.BW2Browser.Skin.ControlState.Normal, 255, 255, 255)>
    <InlineData(OblaTec.BW2Browser.Skin.ControlState.Focus, 255, 255, 128)>
    <InlineData(OblaTec.BW2Browser.Skin.ControlState.Disabled, 10, 20, 30)>
    <InlineData(OblaTec.BW2Browser.Skin.ControlState.ROnly, 10, 20, 30)>
    <InlineData(OblaTec.BW2Browser.Skin.ControlState.RequiresCorrection Or OblaTec.BW2Browser.Skin.ControlState.Focus, 255, 210, 210)>
    Public Sub FieldBackColourFollowsTheState(state As OblaTec.BW2Browser.Skin.ControlState, r As Integer, g As Integer, b As Integer)
        Dim container As Color = Color.FromArgb(10, 20, 30)
        Assert.Equal(Color.FromArgb(r, g, b).ToArgb(), NewSkin()(state, container).ToArgb())
    End Sub

    <Fact>
    Public Sub ASetFieldColourWinsForThatStateAndContainerOnly()
        Dim skin As BW2DefaultSkin = NewSkin()
        skin(OblaTec.BW2Browser.Skin.ControlState.Normal, Color.Gray) = Color.Pink

        ' Compared as a Color rather than by ARGB, so the stored value comes back exactly as it
        ' was set.
        Assert.Equal(Color.Pink, skin(OblaTec.BW2Browser.Skin.ControlState.Normal, Color.Gray))
        ' The same state in another container colour still falls back to the default white.
        Assert.Equal(Color.White.ToArgb(), skin(OblaTec.BW2Browser.Skin.ControlState.Normal, Color.Silver).ToArgb())
    End Sub

    <Fact>
    Public Sub PressedButtonsAreDarkerAndHoveredLighterThanNormal()
        Dim skin As BW2DefaultSkin = NewSkin()
        ' Samples the button at 20,18, near the bottom edge of the 40 by 20 button.
        Dim brightness = Function(state As OblaTec.BW2Browser.Skin.ControlState) As Single
                             Using bmp As Bitmap = Paint(New Size(40, 20), Sub(d) skin.DrawButton(d, New Rectangle(0, 0, 40, 20), state))
                                 Return bmp.GetPixel(20, 18).GetBrightness()
                             End Using
                         End Function
        Dim normal As Single = brightness(OblaTec.BW2Browser.Skin.ControlState.Normal)

        Assert.True(brightness(OblaTec.BW2Browser.Skin.ControlState.Pressed) < normal)
        Assert.True(brightness(OblaTec.BW2Browser.Skin.ControlState.Hover) > normal)
    End Sub

    ' A vertical bar 16 x 200 with the mover 40 long at position 63, as the filter toolbar
    ' computes it: arrows are Width + 1 long, the mover starts behind the up arrow.
    <Theory>
    <InlineData(1, 0, 0, 16, 17)>
    <InlineData(2, 0, 183, 16, 17)>
    <InlineData(3, 0, 80, 16, 40)>
    <InlineData(4, 0, 17, 16, 63)>
    <InlineData(5, 0, 120, 16, 63)>
    <InlineData(0, 0, 0, 0, 0)>
    Public Sub ScrollBarPartsMatchTheToolbarsHitTest(button As Integer, x As Integer, y As Integer, w As Integer, h As Integer)
        ' With width 16 each arrow is 17 long. Part 1 is the up arrow at the top, 2 the down arrow
        ' at 200 - 17 = 183, and 3 the mover at 17 + 63 = 80 for its 40. Part 4 is the track from
        ' 17 down to the mover (63 long), 5 the track from 80 + 40 = 120 to the down arrow (63
        ' long), and 0 gives an empty rectangle.
        Assert.Equal(New Rectangle(x, y, w, h), NewSkin().GetScrollBarButtonRect(button, New Size(16, 200), 63, 40, False))
    End Sub

    ''' <summary>
    ''' The two 24-long buttons meet at 60, the middle of 120. y 10 lies above them, on the handle,
    ''' and x 9 lies past the splitter's 6-pixel width.
    ''' </summary>
    <Theory>
    <InlineData(3, 50, OblaTec.BW2Browser.Skin.SplitterArea.Minimize)>
    <InlineData(3, 70, OblaTec.BW2Browser.Skin.SplitterArea.Maximize)>
    <InlineData(3, 10, OblaTec.BW2Browser.Skin.SplitterArea.SplitterHandle)>
    <InlineData(9, 50, OblaTec.BW2Browser.Skin.SplitterArea.OutSplitter)>
    Public Sub SplitterButtonsSitInTheMiddle(x As Integer, y As Integer, area As OblaTec.BW2Browser.Skin.SplitterArea)
        ' A 6 x 120 horizontal splitter: minimize at 36..59, maximize at 60..83.
        Assert.Equal(area, NewSkin().GetSplitterArea(New Rectangle(0, 0, 6, 120), x, y, SplitterState.Normal, True, True, OblaTec.BW2Browser.Skin.SplitterDirection.Horizontal))
    End Sub

    <Fact>
    Public Sub ImagesAreFoundWhateverTheCaseAndSubStylesSizeTheMenuItems()
        Dim skin As BW2DefaultSkin = NewSkin()

        ' A name written with a lowercase first letter still finds the 16 by 16 title bar cross
        ' image. An unknown name gives False from HasImage and Nothing from GetImage.
        Assert.Equal(New Size(16, 16), skin.GetImage("titleBarButtonCross").Size)
        Assert.True(skin.HasImage("MenuItemL_filter"))
        Assert.False(skin.HasImage("NoSuchSkinImage"))
        Assert.Null(skin.GetImage("NoSuchSkinImage"))

        ' The sub style "filter" gives menu items 3 pixels of left and right padding; no sub style
        ' gives 2.
        Assert.Equal(New Padding(3, 0, 3, 0), skin.GetMenuItemMeasurment("", "filter").Padding)
        Assert.Equal(New Padding(2, 0, 2, 0), skin.GetMenuItemMeasurment("", "").Padding)
    End Sub
End Class
