' Describes how grid borders are filled and painted. FillFormat holds a fill kind, two colors and
' an angle. For solid fills it caches one brush, rebuilt whenever the kind or first color changes;
' gradient brushes are built per call for the given bounds. BorderFormat owns one FillFormat and a
' set of edge widths. Its Draw overloads either hand off to a 3D edge routine, or build a
' frame-shaped region (the cell rectangle minus an inner rectangle inset by the chosen widths) and
' fill it with the fill's brush. Disposing a BorderFormat disposes its fill, which releases the
' cached brush.
Imports OblaTec.BW2Browser.Forms

Namespace Controls.Grid.Formatting
Friend Class FillFormat
    Implements IDisposable

    ''' <summary>
    ''' Cached brush for solid fills, owned by this object. Only SetBrush assigns it, and it is
    ''' disposed there or in Dispose, so callers must not dispose what GetBrush returns for a solid
    ''' fill.
    ''' </summary>
    Friend m_Brush As Brush

#Region "Public Enum"
    Public Enum FillType As Byte
        Solid = 0
        LinearGradient = 1
    End Enum
#End Region

#Region "Private Members"
    Private m_TG As TreeGrid
    Private m_FillType As FillType = FillType.Solid
    Private m_GradientAngle As Single = 0
    ''' <summary>
    ''' Starts fully transparent, so a new fill has no brush and ToDraw reports False until a
    ''' visible Color1 is set.
    ''' </summary>
    Private m_Color1 As Color = Color.FromArgb(0, 0, 0, 0)
    Private m_Color2 As Color = Color.FromArgb(0, 0, 0, 0)
#End Region

#Region "Constructor"
    Public Sub New(ByVal TG As TreeGrid)
        m_TG = TG
    End Sub
#End Region

#Region "Dispose"
    Public Sub Dispose() Implements IDisposable.Dispose
        m_TG = Nothing
        m_Color1 = Nothing
        m_Color2 = Nothing
        If m_Brush IsNot Nothing Then
            m_Brush.Dispose()
            m_Brush = Nothing
        End If
    End Sub
#End Region

#Region "Properties"
    Public Property Type() As FillType
        Get
            Return m_FillType
        End Get
        Set(ByVal Value As FillType)
            ' Only a real change rebuilds the brush, so assigning the same value again creates no
            ' new GDI object.
            If (m_FillType <> Value) Then
                m_FillType = Value
                SetBrush()
            End If
        End Set
    End Property
    Public Property Color1() As Color
        Get
            Return (m_Color1)
        End Get
        Set(ByVal Value As Color)
            If (Not m_Color1.Equals(Value)) Then
                m_Color1 = Value
                SetBrush()
            End If
        End Set
    End Property
    Public Property Color2() As Color
        Get
            Return (m_Color2)
        End Get
        Set(ByVal Value As Color)
            ' Color2 and the angle are read only when GetBrush builds a gradient brush, so
            ' changing them needs no cached-brush rebuild.
            If (Not m_Color2.Equals(Value)) Then
                m_Color2 = Value
            End If
        End Set
    End Property
    Public Property GradientAngle() As Single
        Get
            Return (m_GradientAngle)
        End Get
        Set(ByVal value As Single)
            m_GradientAngle = value
        End Set
    End Property

    ''' <summary>
    ''' Disposes the old brush before replacing it. Only a solid fill with non-zero alpha gets a new
    ''' brush; a gradient or transparent fill leaves m_Brush as Nothing.
    ''' </summary>
    Private Sub SetBrush()
        If (m_Brush IsNot Nothing) Then
            m_Brush.Dispose()
            m_Brush = Nothing
        End If
        If (m_FillType = FillType.Solid AndAlso m_Color1.A <> 0) Then
            m_Brush = New SolidBrush(m_Color1)
        End If
    End Sub

    Public ReadOnly Property ToDraw() As Boolean
        Get
            ' A solid fill with alpha 0 would paint nothing. A gradient counts as drawable even
            ' when both its colors are transparent.
            If (m_Color1.A = 0 AndAlso m_FillType = FillType.Solid) Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' For Solid this returns the shared cached brush, possibly Nothing. For LinearGradient it
    ''' returns a new brush the caller must dispose.
    ''' </summary>
    Public Function GetBrush(ByVal Rect As System.Drawing.Rectangle) As System.Drawing.Brush
        Select Case m_FillType

            Case FillType.Solid
                Return (m_Brush)

            Case FillType.LinearGradient
                Dim C2 As Color = m_Color2
                ' A transparent second color falls back to a very light tint of Color1, so a
                ' gradient with only Color1 set still shades.
                If (C2.A = 0) Then
                    C2 = System.Windows.Forms.ControlPaint.LightLight(m_Color1)
                End If
                ' Built fresh for Rect each call, because the gradient's extent depends on the
                ' area being painted.
                Return (New System.Drawing.Drawing2D.LinearGradientBrush(Rect, m_Color1, C2, m_GradientAngle))
        End Select
        ' Reached only for a FillType byte value outside the two defined cases.
        Return Nothing
    End Function
#End Region

End Class
Friend Class BorderFormat
    Implements IDisposable

    ''' <summary>
    ''' Values are tested with bitwise And. Begin marks a first cell and End a last one; Begin Or
    ''' End (3) would take both outer widths.
    ''' </summary>
    Public Enum BorderDrawPos As Byte
        Middle = 0
        Begin = 1
        [End] = 2
    End Enum

    Private m_TG As TreeGrid
    Private m_LeftBorderSize As Integer = 0
    Private m_UpperBorderSize As Integer = 0
    Private m_RightBorderSize As Integer = 0
    Private m_LowerBorderSize As Integer = 0
    ''' <summary>
    ''' The middle sizes serve as the right and lower widths of cells that are not at the end of
    ''' their row or column.
    ''' </summary>
    Private m_MiddleHoriBorderSize As Integer = 0
    Private m_MiddleVertBorderSize As Integer = 0
    Private m_Fill As FillFormat
    Private m_Draw3D As Boolean
    ''' <summary>
    ''' When set, Draw always applies the upper and lower widths and uses the shrunken rule
    ''' geometry.
    ''' </summary>
    Private m_IsRule As Boolean
    ''' <summary>
    ''' When set, Draw applies the left width to every cell, not only the first in a row.
    ''' </summary>
    Private m_IsApplyColumn As Boolean

    Public Sub New(ByVal TG As TreeGrid)
        m_TG = TG
        m_Fill = New FillFormat(m_TG)
    End Sub
    ''' <summary>
    ''' Disposing the fill releases its cached brush; this object is not usable afterwards.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        m_TG = Nothing
        m_LeftBorderSize = 0
        m_UpperBorderSize = 0
        m_RightBorderSize = 0
        m_LowerBorderSize = 0
        m_MiddleHoriBorderSize = 0
        m_MiddleVertBorderSize = 0
        m_Draw3D = False
        m_Fill.Dispose()
        m_Fill = Nothing
    End Sub
    Public Property Draw3D() As Boolean
        Get
            Return m_Draw3D
        End Get
        Set(ByVal value As Boolean)
            m_Draw3D = value
        End Set
    End Property
    Public ReadOnly Property Fill() As FillFormat
        Get
            Return m_Fill
        End Get
    End Property
    Friend Property IsRule() As Boolean
        Get
            Return m_IsRule
        End Get
        Set(ByVal value As Boolean)
            m_IsRule = value
        End Set
    End Property
    Friend Property IsApplyColumn() As Boolean
        Get
            Return m_IsApplyColumn
        End Get
        Set(ByVal value As Boolean)
            m_IsApplyColumn = value
        End Set
    End Property

    Public Property LeftBorderSize() As Integer
        Get
            Return m_LeftBorderSize
        End Get
        Set(ByVal value As Integer)
            m_LeftBorderSize = value
        End Set
    End Property
    Public Property UpperBorderSize() As Integer
        Get
            Return m_UpperBorderSize
        End Get
        Set(ByVal value As Integer)
            m_UpperBorderSize = value
        End Set
    End Property
    Public Property RightBorderSize() As Integer
        Get
            Return m_RightBorderSize
        End Get
        Set(ByVal value As Integer)
            m_RightBorderSize = value
        End Set
    End Property
    Public Property LowerBorderSize() As Integer
        Get
            Return m_LowerBorderSize
        End Get
        Set(ByVal value As Integer)
            m_LowerBorderSize = value
        End Set
    End Property
    Public Property MiddleHorizontalBorderSize() As Integer
        Get
            Return m_MiddleHoriBorderSize
        End Get
        Set(ByVal value As Integer)
            m_MiddleHoriBorderSize = value
        End Set
    End Property
    Public Property MiddleVerticalBorderSize() As Integer
        Get
            Return m_MiddleVertBorderSize
        End Get
        Set(ByVal value As Integer)
            m_MiddleVertBorderSize = value
        End Set
    End Property
    ''' <summary>
    ''' True if the 3D style is on, or if the fill is visible and at least one width is positive.
    ''' Draw checks only the fill, but with all widths zero its inner rectangle equals Rect and
    ''' nothing is painted.
    ''' </summary>
    Public ReadOnly Property ToDraw() As Boolean
        Get
            Return m_Draw3D OrElse (m_Fill.ToDraw AndAlso (m_LeftBorderSize > 0 OrElse _
                                                           m_UpperBorderSize > 0 OrElse _
                                                           m_RightBorderSize > 0 OrElse _
                                                           m_LowerBorderSize > 0 OrElse _
                                                           m_MiddleVertBorderSize > 0 OrElse _
                                                           m_MiddleHoriBorderSize > 0))
        End Get
    End Property
    ''' <summary>
    ''' The 3D edge is treated as a fixed height of 2, ignoring the configured widths.
    ''' </summary>
    Public Function GetHeight() As Integer
        If m_Draw3D Then
            Return 2
        Else
            Return m_UpperBorderSize + m_LowerBorderSize
        End If
    End Function
#Region "Drawing"
    ''' <summary>
    ''' Paints one cell's border. PosHori and PosVert tell whether the cell is first, last or inner,
    ''' so that outer widths are used on the grid's edges and middle widths between cells.
    ''' </summary>
    Public Overloads Sub Draw(ByVal Draw As Drawing, _
                              ByVal Rect As Rectangle, _
                              ByVal PosHori As BorderDrawPos, _
                              ByVal PosVert As BorderDrawPos)

        ' The 3D style is drawn entirely by the skin and ignores every width and the fill.
        If (m_Draw3D) Then
            m_TG.Skin.ControlSkin.DrawBorder(Draw, Rect, _
                                             Skin.ControlState.Normal, _
                                             Skin.BorderStyle.BorderHeader)
        ElseIf m_Fill.ToDraw Then
            ' Inner cells start with no left or top edge. Their right and bottom use the middle
            ' sizes, so adjacent cells share one line instead of drawing two.
            Dim LeftWidth As Integer = 0 _
                , UpperWidth As Integer = 0 _
                , RightWidth As Integer = m_MiddleHoriBorderSize _
                , LowerWidth As Integer = m_MiddleVertBorderSize

            ' Example: Rect (10,20,100,30), PosHori Begin, PosVert Middle, left 2, middle sizes 1
            ' each. This gives widths L2 U0 R1 B1 and an excluded rectangle (12,20,97,29), leaving
            ' a 2px left strip, a 1px right strip and a 1px bottom strip.
            If (PosHori And BorderDrawPos.Begin) <> 0 OrElse _
              m_IsApplyColumn Then LeftWidth = m_LeftBorderSize
            If (PosHori And BorderDrawPos.End) <> 0 Then RightWidth = m_RightBorderSize
            If (PosVert And BorderDrawPos.Begin) <> 0 OrElse _
               m_IsRule Then UpperWidth = m_UpperBorderSize
            If (PosVert And BorderDrawPos.End) <> 0 OrElse _
               m_IsRule Then LowerWidth = m_LowerBorderSize

            Dim Area As Region
            If Me.m_IsRule Then
                ' Rule geometry drops the last pixel row and shifts right by one for a first cell.
                ' Rect (0,0,50,20) with Begin and a right width becomes main rectangle
                ' (1,0,49,19).
                Dim IncrementX As Integer = Rect.X _
                    , IncrementWidth As Integer = Rect.Width _
                    , IncrementHeight As Integer = Rect.Height - 1

                If (PosHori And BorderDrawPos.Begin) <> 0 Then
                    IncrementX += 1
                End If
                If RightWidth <> 0 Then IncrementWidth -= 1

                Dim GDMainRect As New Rectangle(IncrementX, Rect.Y, IncrementWidth, IncrementHeight)
                Area = New Region(GDMainRect)
                Area.Exclude(New Rectangle(IncrementX + LeftWidth, Rect.Y + UpperWidth, _
                                    IncrementWidth - LeftWidth - RightWidth, _
                                    IncrementHeight - UpperWidth - LowerWidth))

            Else
                Area = New Region(Rect)
                Area.Exclude(New Rectangle(Rect.X + LeftWidth, Rect.Y + UpperWidth, _
                                    Rect.Width - LeftWidth - RightWidth, _
                                    Rect.Height - UpperWidth - LowerWidth))

            End If

            ' The region is filled with a brush sized to the whole Rect, so a gradient spans the
            ' cell rather than just the frame.
            Dim FillBrush As Brush = m_Fill.GetBrush(Rect)
            Draw.GetGraphics.FillRegion(FillBrush, Area)
            Area.Dispose()
            ' Only gradient brushes are created per call; the solid brush belongs to the fill and
            ' must stay alive.
            If m_Fill.Type = FillFormat.FillType.LinearGradient Then FillBrush.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Same edge rules as the other overload. When ToDrawLowerPart is set, the frame is extended
    ''' downward by a second band directly under Rect, with LowerPartRect's width and Rect's height.
    ''' </summary>
    Friend Overloads Sub Draw(ByVal Draw As Drawing, _
                                 ByVal Rect As Rectangle, _
                                 ByVal LowerPartRect As Rectangle, _
                                 ByVal ToDrawLowerPart As Boolean, _
                                 ByVal PosHori As BorderDrawPos, _
                                 ByVal PosVert As BorderDrawPos)
        ' 3D edges go to the drawing helper, and the lower-part rectangle is passed along only
        ' when requested.
        If m_Draw3D Then
            If ToDrawLowerPart Then
                Draw.DrawEdge(Rect, LowerPartRect, False)
            Else
                Draw.DrawEdge(Rect.Location, Rect.Size, False, 1)
            End If
            Return
        End If

        If m_Fill.ToDraw Then
            Dim LeftWidth As Integer = 0 _
                , UpperWidth As Integer = 0 _
                , RightWidth As Integer = m_MiddleHoriBorderSize _
                , LowerWidth As Integer = m_MiddleVertBorderSize

            If (PosHori And BorderDrawPos.Begin) <> 0 OrElse _
              m_IsApplyColumn Then LeftWidth = m_LeftBorderSize
            If (PosHori And BorderDrawPos.End) <> 0 Then RightWidth = m_RightBorderSize
            If (PosVert And BorderDrawPos.Begin) <> 0 OrElse _
               m_IsRule Then UpperWidth = m_UpperBorderSize
            If (PosVert And BorderDrawPos.End) <> 0 OrElse _
               m_IsRule Then LowerWidth = m_LowerBorderSize

            Dim Area As Region
            ' Paths are used so the main band and the lower band can be combined into one region
            ' before excluding the inner rectangles.
            Dim GDExcludeRgn As New System.Drawing.Drawing2D.GraphicsPath
            Dim GDRgn As New System.Drawing.Drawing2D.GraphicsPath

            If Me.m_IsRule Then
                Dim IncrementX As Integer = Rect.X _
                    , IncrementWidth As Integer = Rect.Width _
                    , IncrementHeight As Integer = Rect.Height - 1

                If (PosHori And BorderDrawPos.Begin) <> 0 Then
                    IncrementX += 1
                End If
                If RightWidth <> 0 Then IncrementWidth -= 1

                Dim GDMainRect As New Rectangle(IncrementX, Rect.Y, IncrementWidth, IncrementHeight)
                Dim ExcludeRect As New Rectangle(IncrementX + LeftWidth, Rect.Y + UpperWidth, _
                                    IncrementWidth - LeftWidth - RightWidth, _
                                    IncrementHeight - UpperWidth - LowerWidth)

                If ToDrawLowerPart Then
                    GDRgn.AddRectangle(GDMainRect)
                    ' The second rectangle starts at the main rectangle's Bottom, so the two touch
                    ' without overlapping and both stay filled in the path-built region.
                    GDRgn.AddRectangle(New Rectangle(GDMainRect.X, GDMainRect.Bottom, LowerPartRect.Width, GDMainRect.Height))
                    GDExcludeRgn.AddRectangle(ExcludeRect)
                    ' The inner rectangle is repeated one band lower, so the lower band keeps the
                    ' same edge widths as the upper.
                    GDExcludeRgn.AddRectangle(New Rectangle(ExcludeRect.X, ExcludeRect.Bottom, LowerPartRect.Width, ExcludeRect.Height))
                Else
                    GDRgn.AddRectangle(GDMainRect)
                    GDExcludeRgn.AddRectangle(ExcludeRect)
                End If
                Area = New Region(GDRgn)
                Area.Exclude(GDExcludeRgn)
            Else
                Dim ExcludeRect As New Rectangle(Rect.X + LeftWidth, Rect.Y + UpperWidth, _
                                    Rect.Width - LeftWidth - RightWidth, _
                                    Rect.Height - UpperWidth - LowerWidth)
                If ToDrawLowerPart Then
                    GDRgn.AddRectangle(Rect)
                    GDRgn.AddRectangle(New Rectangle(Rect.X, Rect.Bottom, LowerPartRect.Width, Rect.Height))
                    GDExcludeRgn.AddRectangle(ExcludeRect)
                    GDExcludeRgn.AddRectangle(New Rectangle(ExcludeRect.X, ExcludeRect.Bottom, LowerPartRect.Width, ExcludeRect.Height))
                Else
                    GDRgn.AddRectangle(Rect)
                    GDExcludeRgn.AddRectangle(ExcludeRect)
                End If
                Area = New Region(GDRgn)
                Area.Exclude(GDExcludeRgn)
            End If

            Dim FillBrush As Brush = m_Fill.GetBrush(Rect)
            Draw.GetGraphics.FillRegion(FillBrush, Area)
            Area.Dispose()
            ' Both paths and the region are disposed here, each call, since nothing keeps them
            ' after the fill.
            If m_Fill.Type = FillFormat.FillType.LinearGradient Then FillBrush.Dispose()
            GDExcludeRgn.Dispose()
            GDRgn.Dispose()
        End If
    End Sub

#End Region
End Class
End Namespace
