Imports System.Drawing
Imports System.Windows.Forms
Imports OblaTec.BW2Browser.Forms

''' <summary>
''' Checks the form skin's drawing rules against fixed numbers: its title-bar button bitmaps, where
''' each title-bar button lands counted from the right edge, when a base-colour change rebuilds
''' resources, the opacity of the focus colours, and which pixel rows the title separator and border
''' outline paint. Every skin comes from NewSkin, which calls AppFixture.App() first so the
''' application fixture exists before any skin is built. The painting tests draw onto a black bitmap
''' and compare single pixels by ARGB value.
''' </summary>
Public Class FormSkinTests

    ''' <summary>
    ''' Subclass that counts OnSetColors calls in place of the base work, so a test can see how
    ''' often a base-colour assignment triggers a rebuild.
    ''' </summary>
    Private Class CountingSkin
        Inherits BW2FormSkin

        ''' <summary>
        ''' Not assumed to be zero after construction; the test reads it once the constructor has
        ''' finished and compares later values against that.
        ''' </summary>
        Public Rebuilds As Integer

        Public Sub New()
            MyBase.New(Nothing)
        End Sub

        ''' <summary>
        ''' Replaces the base override entirely, so no resources are built here; only the counter
        ''' moves.
        ''' </summary>
        Protected Overrides Sub OnSetColors(newColor As Color, setColor As Boolean)
            Rebuilds += 1
        End Sub
    End Class

    Private Shared Function NewSkin() As BW2FormSkin
        AppFixture.App()
        Return New BW2FormSkin(Nothing)
    End Function

    <Fact>
    Public Sub TitleBarButtonImagesComeFromTheSkinResources()
        Dim images As Bitmap() = {Global.OblaTec.BW2Browser.Skin.My.Resources.titlebarbuttoncross, Global.OblaTec.BW2Browser.Skin.My.Resources.titlebarbuttonmaximize,
                                  Global.OblaTec.BW2Browser.Skin.My.Resources.titlebarbuttonminimize, Global.OblaTec.BW2Browser.Skin.My.Resources.titlebarbuttoncascade,
                                  Global.OblaTec.BW2Browser.Skin.My.Resources.titlebarbuttonpin}
        For Each img As Bitmap In images
            Assert.NotNull(img)
            ' Every title-bar button image must be exactly 16 by 16 pixels.
            Assert.Equal(New Size(16, 16), img.Size)
        Next
        Assert.NotNull(Global.OblaTec.BW2Browser.Skin.My.Resources.InactiveFormEffect)
    End Sub

    <Theory>
    <InlineData(TitleBarButtonKey.Cross, FormWindowState.Normal, 380, 3)>
    <InlineData(TitleBarButtonKey.Maximize, FormWindowState.Normal, 363, 3)>
    <InlineData(TitleBarButtonKey.Pin, FormWindowState.Normal, 329, 3)>
    <InlineData(TitleBarButtonKey.Pin, FormWindowState.Maximized, 332, 0)>
    Public Sub ButtonsTakeSlotsFromTheRightEdge(key As TitleBarButtonKey, state As FormWindowState, x As Integer, y As Integer)
        ' With all four buttons visible, slots step 17 pixels leftwards from the right edge in
        ' Normal state: Cross 380, Maximize 363, Minimize 346, Pin 329, all at y 3. Maximized, Pin
        ' sits at 332 and y 0.
        Dim all As TitleBarButtonKey = TitleBarButtonKey.Cross Or TitleBarButtonKey.Maximize Or TitleBarButtonKey.Minimize Or TitleBarButtonKey.Pin

        Assert.Equal(New Point(x, y), NewSkin().CalculateButtonPosition(New Rectangle(0, 0, 400, 22), key, all, state))
    End Sub

    <Fact>
    Public Sub HiddenButtonsFreeTheirSlots()
        ' With only Pin in the visible set, Pin takes the first slot, the one Cross holds when
        ' shown, at (380, 3).
        Assert.Equal(New Point(380, 3), NewSkin().CalculateButtonPosition(New Rectangle(0, 0, 400, 22), TitleBarButtonKey.Pin, TitleBarButtonKey.Pin, FormWindowState.Normal))
    End Sub

    <Fact>
    Public Sub OnlyAChangedBaseColorRebuildsTheResources()
        AppFixture.App()
        Dim skin As New CountingSkin()
        Dim afterConstruction As Integer = skin.Rebuilds

        ' Assigning the colour the skin already has must not call OnSetColors.
        skin.BaseColor = skin.BaseColor
        Assert.Equal(afterConstruction, skin.Rebuilds)

        ' A different colour calls OnSetColors exactly once and is kept as the new value.
        skin.BaseColor = Color.Red
        Assert.Equal(afterConstruction + 1, skin.Rebuilds)
        Assert.Equal(Color.Red, skin.BaseColor)
    End Sub

    <Fact>
    Public Sub FocusColoursAreTheMenuFocusColourAtFixedOpacities()
        Dim skin As BW2FormSkin = NewSkin()
        Dim menuFocus As Color = AppFixture.App().CurrentStyle.Colors.GetColor("MenuFocus")

        ' ToArgb is compared so that a named Color and an equal unnamed one still match; the
        ' alphas are 70 for focus and 160 for pressed.
        Assert.Equal(Color.FromArgb(70, menuFocus).ToArgb(), skin.FocusBrushColor.ToArgb())
        Assert.Equal(Color.FromArgb(160, menuFocus).ToArgb(), skin.PressedFocusBrushColor.ToArgb())
    End Sub

    <Theory>
    <InlineData(FormWindowState.Normal, 23)>
    <InlineData(FormWindowState.Maximized, 20)>
    Public Sub TitleSeparatorSitsTwoPixelsAboveTheTitleBarBottom(state As FormWindowState, lineY As Integer)
        Using bmp As New Bitmap(400, 40)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.Black)
                ' For a 22-pixel title bar the separator row is y 23 in Normal state and y 20 when
                ' maximized; the row just below must not be LightGray.
                NewSkin().DrawTitleBar(g, New Rectangle(0, 0, 400, 22), "", "", True, 0, state)
            End Using
            Assert.Equal(Color.LightGray.ToArgb(), bmp.GetPixel(100, lineY).ToArgb())
            Assert.NotEqual(Color.LightGray.ToArgb(), bmp.GetPixel(100, lineY + 1).ToArgb())
        End Using
    End Sub

    <Theory>
    <InlineData(True, 69, 145, 242)>
    <InlineData(False, 128, 128, 128)>
    Public Sub BorderOutlineShowsWhetherTheFormIsActive(active As Boolean, r As Integer, g As Integer, b As Integer)
        Using bmp As New Bitmap(100, 100)
            Using gr As Graphics = Graphics.FromImage(bmp)
                gr.Clear(Color.Black)
                NewSkin().DrawBorder(gr, New Rectangle(0, 0, 100, 100), active)
            End Using
            ' The outermost column, x 0, holds the outline colour, (69, 145, 242) when active and
            ' (128, 128, 128) when inactive; the column inside it, x 1, is white in both cases.
            Assert.Equal(Color.FromArgb(r, g, b).ToArgb(), bmp.GetPixel(0, 50).ToArgb())
            Assert.Equal(Color.White.ToArgb(), bmp.GetPixel(1, 50).ToArgb())
        End Using
    End Sub
End Class
