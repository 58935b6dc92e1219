' Draws a panel made of stacked bands, shown with fixed colours: a title, optional menu and
' toolbar strips, a picture (or a gradient when there is none) and a tab strip. An optional status
' bar sits at the bottom, and the content area fills what remains. On each resize, Arrange
' computes the band rectangles from heights, visibility flags and borders, and DrawUpperRegion
' renders the bands into the m_DrawUpper buffer. OnPaint then blits that buffer at the control's
' position and fills the status and content areas directly, with m_ObjectTab painting inside the
' content rectangle.
Imports System.Drawing

Namespace Forms

  Public Class DashHost : Inherits Control

    ''' <summary>
    ''' m_ObjectTab receives the content rectangle from Arrange and paints itself there.
    ''' </summary>
    Private m_ObjectTab As New ObjectTab

    Private m_TitleFont As Font 
    Private m_TitleBrush As Brush = New SolidBrush(Color.FromArgb(255, 75, 140, 192))
    Private m_TitleFontBrush As Brush = New SolidBrush(Color.White)
    Private m_TabColor As Color = Color.FromArgb(255, 75, 140, 192)
    Private m_TabBrush As Brush
    ''' <summary>
    ''' An alpha below 255 makes the tab strip translucent, and Arrange then overlaps it with the
    ''' band above.
    ''' </summary>
    Private m_TabOpacity As Integer = 170
    Private m_ContentBrush As Brush = New SolidBrush(Color.White)
    Private m_RectTitle As Rectangle
    Private m_RectPicture As Rectangle
    Private m_RectMenu As Rectangle
    Private m_RectToolBar As Rectangle
    Private m_RectTabs As Rectangle
    Private m_RectStatusBar As Rectangle
    Private m_RectContent As Rectangle

    Private m_DrawUpper As Drawing
    ''' <summary>
    ''' The total height of the stacked upper bands, set by Arrange; it is both the buffer height
    ''' and the top of the content area.
    ''' </summary>
    Private m_UpperHeight As Integer
    Private m_Picture As Image

    Private m_LeftBorder As Integer = 0
    Private m_UpperBorder As Integer = 0
    Private m_RightBorder As Integer = 0
    Private m_LowerBorder As Integer = 0


    Private m_TitleHeight As Integer = 20
    Private m_PictureHeight As Integer = 80
    Private m_MenuHeight As Integer = 20
    Private m_ToolBarHeight As Integer = 20
    Private m_TabsHeight As Integer = 25
    Private m_StatusBarHeight As Integer = 20
    Private m_TitleVisible As Boolean = True
    Private m_PictureVisible As Boolean = True
    Private m_MenuVisible As Boolean = False
    Private m_ToolBarVisible As Boolean = False
    Private m_TabsVisible As Boolean = True
    Private m_StatusBarVisible As Boolean = False

    Public Sub New(ByVal Container As ControlContainer, ByRef BusinessItem As BusinessObjects.BusinessItem)
      MyBase.New(Container)
      UseMemoryBitmap = False
      EditItemGUID = "77f3a236-4b40-4aad-a75b-6c0c946cfc3e"
      m_DrawUpper = New Drawing(Color.White)
      m_TitleFont = New Font("Tahoma", 12, FontStyle.Regular)
      ' The tab brush reuses the tab colour's RGB with m_TabOpacity as alpha, so changing the
      ' opacity later won't affect this brush.
      m_TabBrush = New SolidBrush(Color.FromArgb(m_TabOpacity, m_TabColor.R, m_TabColor.G, m_TabColor.B))
      m_Picture = Nothing
    End Sub

    Protected Overrides Sub OnResize(ByRef Position As System.Drawing.Point, ByRef Size As System.Drawing.Size)
      Arrange()
      DrawUpperRegion()
    End Sub
    Private Sub Arrange()
      ' Every band shares the same width, the control width minus the side borders.
      Dim ct As Integer = Me.Size.Width - m_LeftBorder - m_RightBorder
      Dim t As Integer = m_UpperBorder

      If m_TitleVisible Then
        m_RectTitle = New Rectangle(m_LeftBorder, t, ct, m_TitleHeight)
        t += m_TitleHeight
      End If

      If m_MenuVisible Then
        m_RectMenu = New Rectangle(m_LeftBorder, t, ct, m_MenuHeight)
        t += m_MenuHeight
      End If

      If m_ToolBarVisible Then
        m_RectToolBar = New Rectangle(m_LeftBorder, t, ct, m_ToolBarHeight)
        t += m_ToolBarHeight
      End If

      If m_PictureVisible Then
        m_RectPicture = New Rectangle(m_LeftBorder, t, ct, m_PictureHeight)
        t += m_PictureHeight
      End If

      If m_TabsVisible Then
        ' With default heights and zero borders, the title covers 0–20 and the picture 20–100; the
        ' tabs then start at 100 − 25 = 75 and sit over the picture's lower part, and the upper
        ' height ends at 100.
        If m_TabOpacity < 255 Then t -= m_TabsHeight
        m_RectTabs = New Rectangle(m_LeftBorder, t, ct, m_TabsHeight)
        t += m_TabsHeight
      End If

      m_UpperHeight = t

      If m_StatusBarVisible Then
        ' The status bar is anchored to the bottom edge, and the content fills the gap; for
        ' example, a height of 400 with the defaults gives a content height of 400 − 20 − 100 =
        ' 280.
        m_RectStatusBar = New Rectangle(m_LeftBorder, Me.Size.Height - m_LowerBorder - m_StatusBarHeight, ct, m_StatusBarHeight)
        m_RectContent = New Rectangle(m_LeftBorder, m_UpperHeight, ct, Me.Size.Height - m_StatusBarHeight - m_LowerBorder - m_UpperHeight)
      Else
        m_RectContent = New Rectangle(m_LeftBorder, m_UpperHeight, ct, Me.Size.Height - m_LowerBorder - m_UpperHeight)
      End If

      m_ObjectTab.Rect = m_RectContent
      m_ObjectTab.Arrange()

    End Sub

    Private Sub DrawUpperRegion()

      Dim g As Graphics = Me.Container.CreateGraphics
      If g Is Nothing Then Exit Sub

      Try

        Dim d As Drawing = m_DrawUpper
        ' The session spans the full width and m_UpperHeight, the same order of bands as Arrange.
        d.StartSession(g, Me.Position, New Size(Me.Size.Width, m_UpperHeight))

        If m_TitleVisible Then
          DrawTitleRegion()
        End If

        If m_MenuVisible Then
          DrawMenuRegion()
        End If

        If m_ToolBarVisible Then
          DrawToolbarRegion()
        End If

        If m_PictureVisible Then
          DrawPictureRegion()
        End If

        If m_TabsVisible Then
          DrawTabRegion()
        End If

        d.EndSession()

      Finally
        g.Dispose()
      End Try
    End Sub

    Private Sub DrawTitleRegion()
      m_DrawUpper.Brush = m_TitleBrush
      m_DrawUpper.FillRectangle(m_RectTitle)
    End Sub

    Private Sub DrawMenuRegion()
      m_DrawUpper.Brush = Brushes.DarkGoldenrod
      m_DrawUpper.FillRectangle(m_RectMenu)
    End Sub

    Private Sub DrawToolbarRegion()
      m_DrawUpper.Brush = Brushes.DarkMagenta
      m_DrawUpper.FillRectangle(m_RectToolBar)
    End Sub

    Private Sub DrawPictureRegion()

      If m_Picture Is Nothing Then
        Dim br As Drawing2D.LinearGradientBrush = New Drawing2D.LinearGradientBrush(m_RectPicture.Location,
                                                                                    New Point(m_RectPicture.Right, m_RectPicture.Bottom),
                                                                                    Color.DarkBlue, Color.LightBlue)
        m_DrawUpper.Brush = br
        m_DrawUpper.FillRectangle(m_RectPicture)
        br.Dispose()
      Else
        Dim r As New Region(m_RectPicture)
        ' The picture is clipped to its band, so larger images don't spill into the bands around
        ' it.
        m_DrawUpper.SetClip(r)
        m_DrawUpper.DrawPicture(m_RectPicture.Location, m_Picture)
        r.Dispose()
      End If
    End Sub

    Private Sub DrawTabRegion()
      m_DrawUpper.Brush = m_TabBrush
      m_DrawUpper.FillRectangle(m_RectTabs)
    End Sub

    Protected Overrides Sub OnPaint(ByVal g As System.Drawing.Graphics)
      'upper region
      m_DrawUpper.Blit(g, Me.Position)

      Dim r As Rectangle

      If m_StatusBarVisible Then
        r = m_RectStatusBar
        r.Offset(Me.Position)
        g.FillRectangle(Brushes.Azure, r)
      End If


      'Content Region
      r = m_RectContent
      r.Offset(Me.Position)
      g.FillRectangle(m_ContentBrush, r)
      m_ObjectTab.Paint(g, Me.Position)

    End Sub

    Protected Overrides Sub OnAppear(ByVal FirstTime As Boolean)
      ' The layout and buffer are built before the first paint, since OnPaint only blits what
      ' DrawUpperRegion produced.
      Me.OnResize(Me.Position, Me.Size)
      Me.Paint()
    End Sub

    Protected Overrides Sub OnDispose()

      m_TitleFont.Dispose()
      m_TitleFont = Nothing

      m_TitleBrush.Dispose()
      m_TitleBrush = Nothing

      m_TitleFontBrush.Dispose()
      m_TitleFontBrush = Nothing

      m_TabBrush.Dispose()
      m_TabBrush = Nothing

      m_ContentBrush.Dispose()
      m_ContentBrush = Nothing

      m_DrawUpper.Dispose()
      m_DrawUpper = Nothing

      ' m_Picture may be Nothing, unlike the brushes and the font created in the constructor.
      If Not m_Picture Is Nothing Then
        m_Picture.Dispose()
        m_Picture = Nothing
      End If

      MyBase.OnDispose()
    End Sub

  End Class

End Namespace
