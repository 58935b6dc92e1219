' Lays out the chart control whenever it is resized, then fills the edit panel when the chart
' enters edit mode. OnResize always repositions the toolbar, then runs ResizeTitle, ResizeChart
' and ResizeRenderer in that order, but only when the chart is visible, non-empty and not in an
' error state. The order matters: ResizeChart reads the title size, and ResizeRenderer copies the
' draw area that ResizeChart produced. The shared fields m_Title, m_Axes, m_DrawArea and m_Legend
' carry the layout from one step to the next.
Imports System.Data.SqlClient
Imports TechnologieMgt.BW2Global.Core
Imports System.Drawing.Drawing2D
Imports System.Web
Imports OblaTec.BW2Browser.Controls.Chart


Namespace Controls
    Partial Public Class Chart
        Inherits Forms.Control
        Implements Forms.IFilterableControl

#Region " Styles "

#Region " Fonts "

        'Style <=> Font

#End Region

#Region " Chart: Title "

#End Region

#Region " Tooltip related "

#End Region


#End Region

#Region " Chart drawing "
        'boolean nodig-> m_Drawarea-> bool nodig + ondraw

#End Region

#Region " Constructor "

#End Region

#Region " FromXML "

#End Region

#Region " Control Resizing "

        ''' <summary>
        ''' An empty caption collapses the title to zero size at the origin, so ResizeChart adds no
        ''' title spacing. Otherwise the title is centred horizontally and placed below the upper
        ''' border, and below the toolbar when it is shown.
        ''' </summary>
        Private Sub ResizeTitle()
            If m_Title IsNot Nothing Then
                If m_Title.Caption = "" Then
                    m_Title.m_Pos.X = 0
                    m_Title.m_Pos.Y = 0
                    m_Title.m_Size.Width = 0
                    m_Title.m_Size.Height = 0
                    Exit Sub
                End If
                m_Title.m_Size.Width = GetStringWidth(m_Title.Caption.Trim(), m_Title.Font)
                m_Title.m_Size.Height = m_Title.Font.Height
                ' CInt rounds halves to even. For a width of 401 and a title width of 101, this
                ' gives CInt(200.5)=200 minus CInt(50.5)=50, so X=150.
                m_Title.m_Pos.X = CInt(Size.Width / 2) - CInt(m_Title.m_Size.Width / 2)
                m_Title.m_Pos.Y = m_UpperBorder
                If ToolbarVisible Then
                    m_Title.m_Pos.Y += m_TB.Size.Height
                End If
            End If
        End Sub

        ''' <summary>
        ''' Places the axes, draw area and legend inside the control. New sizes are applied only
        ''' when more than 20 pixels of room remain in that direction; otherwise the previous sizes
        ''' are kept.
        ''' </summary>
        Private Sub ResizeChart()
            Dim MinWidth As Integer = 20
            Dim MinHeight As Integer = 20
            Dim LegendVisible As Boolean = m_Legend.Visible
            Dim LegendPosX As Integer
            Dim LegendWidth As Integer
            Dim AreaWidth As Integer
            Dim AreaHeight As Integer
            Dim DrawWidth As Integer
            Dim DrawHeight As Integer

            If LegendVisible Then
                ' The legend asks for its border, colour square and longest inscription, capped at
                ' m_MaxWidth. For example, with a control width of 600, a right border of 10 and a
                ' capped width of 120, LegendPosX is 470 and LegendWidth is 120.
                Dim MaxLegendWidth As Integer = m_Legend.m_LeftBorder + m_Legend.m_SquareWidth + m_Legend.m_MaxInscriptionWidth
                If MaxLegendWidth > m_Legend.m_MaxWidth Then
                    MaxLegendWidth = m_Legend.m_MaxWidth
                End If
                LegendPosX = Size.Width - MaxLegendWidth - m_RightBorder
                LegendWidth = Size.Width - LegendPosX - m_RightBorder
            End If

            If m_Axes.m_ToDraw Then
                m_Axes.m_Y.Pos.X = m_LeftBorder
                m_Axes.m_Y.Size.Width = GetYAxisWidth()
                m_Axes.m_X.Pos.X = GetXAxisPosX()
                ' LegendWidth is still 0 here when the legend is hidden.
                Dim XAxisSize As Size = GetXAxisSize(LegendWidth)
                Dim YAxisHeight As Integer = GetYAxisHeight(XAxisSize.Height)

                Dim XAxisSpace As Integer = Size.Width - m_Axes.m_X.Pos.X - m_RightBorder
                If LegendVisible Then
                    XAxisSpace -= LegendWidth + m_LegendBorder
                End If
                ' When there is too little horizontal room, the X axis keeps its previous width.
                If XAxisSpace > MinWidth Then
                    m_Axes.m_X.Size.Width = XAxisSize.Width
                End If

                Dim YAxisSpace As Integer = Size.Height - XAxisSize.Height - m_UpperBorder - m_LowerBorder
                If m_Title.m_Size.Height > 0 Then
                    YAxisSpace -= m_Title.m_Size.Height + m_TitleBorder
                End If
                If ToolbarVisible Then
                    YAxisSpace -= m_TB.Size.Height
                End If
                If YAxisSpace > MinHeight Then
                    ' The X axis is anchored to the bottom edge, just above the lower border.
                    m_Axes.m_X.Pos.Y = Size.Height - XAxisSize.Height - m_LowerBorder
                    m_Axes.m_X.Size.Height = XAxisSize.Height
                    m_Axes.m_Y.Size.Height = YAxisHeight
                End If

                ' The axes are calculated after their sizes are set. Their real extents are then
                ' read back through GetHeight and GetWidth, so the lines below must run after this
                ' step.
                m_Axes.m_X.Calculate()
                m_Axes.m_Y.Calculate()

                ' The Y axis top sits one axis height above the X axis. A caption moves it up by
                ' the font height plus 10, and the draw area is moved back down by the same amount
                ' below, so plotting starts under the caption.
                m_Axes.m_Y.Pos.Y = m_Axes.m_X.Pos.Y - m_Axes.m_Y.GetHeight()
                If m_Axes.m_Y.Caption <> "" Then
                    m_Axes.m_Y.Pos.Y -= m_Font.Height + 10
                End If
                m_Axes.m_Y.Size.Height = m_Axes.m_Y.GetHeight()
                ' The X axis width includes m_BorderOffset on both sides. ResizeRenderer later
                ' indents the renderers by that offset.
                m_Axes.m_X.Size.Width = m_Axes.m_X.GetWidth() + 2 * m_Axes.m_X.m_BorderOffset

                ' With axes, the legend is moved to just right of the X axis. It takes whatever
                ' width remains up to the right border, replacing the right-aligned placement
                ' computed earlier.
                LegendPosX = m_Axes.m_X.Pos.X + m_Axes.m_X.Size.Width + m_LegendBorder
                LegendWidth = Size.Width - LegendPosX - m_RightBorder

                m_DrawArea.m_Pos.X = m_Axes.m_X.Pos.X
                m_DrawArea.m_Pos.Y = m_Axes.m_Y.Pos.Y
                If m_Axes.m_Y.Caption <> "" Then
                    m_DrawArea.m_Pos.Y += m_Font.Height + 10
                End If
            Else
                m_DrawArea.m_Pos.X = m_LeftBorder
                m_DrawArea.m_Pos.Y = m_UpperBorder
                ' A title that ResizeTitle collapsed has Pos.Y 0, so no title space is added for
                ' it.
                If m_Title.m_Pos.Y > 0 Then
                    m_DrawArea.m_Pos.Y += m_Title.m_Size.Height + m_TitleBorder
                End If
                If ToolbarVisible Then
                    m_DrawArea.m_Pos.Y += m_TB.Size.Height
                End If
            End If

            ' AreaWidth and AreaHeight measure the free room. They only decide whether the new
            ' sizes below are applied.
            AreaWidth = Size.Width - m_LeftBorder - m_RightBorder
            If LegendVisible Then
                AreaWidth -= LegendWidth + m_LegendBorder
            End If
            AreaHeight = Size.Height - m_UpperBorder - m_LowerBorder
            If m_Title.m_Size.Height > 0 Then
                AreaHeight -= m_Title.m_Size.Height + m_TitleBorder
            End If
            If ToolbarVisible Then
                AreaHeight -= m_TB.Size.Height
            End If

            DrawWidth = AreaWidth
            DrawHeight = AreaHeight
            ' With axes, the drawing size comes from the calculated axes, and the free room loses
            ' the Y-axis strip and the X-axis height.
            If m_Axes.m_ToDraw Then
                DrawWidth = m_Axes.m_X.Size.Width
                DrawHeight = m_Axes.m_Y.Size.Height
                AreaWidth -= m_Axes.m_X.Pos.X - m_LeftBorder
                AreaHeight -= m_Axes.m_X.Size.Height
            End If

            ' With axes, a changed width is applied even when the free room is small, so the draw
            ' area follows the axis width. The legend position and width are updated together with
            ' it.
            If AreaWidth > MinWidth OrElse (m_Axes.m_ToDraw AndAlso m_DrawArea.m_Size.Width <> DrawWidth) Then
                m_DrawArea.m_Size.Width = DrawWidth
                m_Legend.m_Pos.X = LegendPosX
                m_Legend.m_Pos.Y = m_DrawArea.m_Pos.Y
                m_Legend.m_Size.Width = LegendWidth
            End If
            If AreaHeight > MinHeight Then
                m_DrawArea.m_Size.Height = DrawHeight
                ' The legend spans the draw area plus the X-axis band beneath it.
                m_Legend.m_Size.Height = DrawHeight + m_Axes.m_X.Size.Height
            End If
        End Sub

        ''' <summary>
        ''' The toolbar is resized even when the chart itself is skipped.
        ''' </summary>
        Protected Overrides Sub OnResize(ByRef Position As Point, ByRef Size As Size)
            ResizeToolBar(Position, Size)
            If Not m_ChartException AndAlso Not NotYetVisible AndAlso Not IsEmpty() Then
                ResizeTitle()
                ResizeChart()
                ResizeRenderer()
            End If
        End Sub

        ''' <summary>
        ''' The toolbar stays at the control origin; the passed position and size are not used here.
        ''' </summary>
        Protected Overrides Sub OnMove(ByRef Position As Point, ByRef Size As Size)
            If ToolbarVisible Then
                m_TB.Position = New Point(0, 0)
                m_TB.Refresh()
            End If
        End Sub

#End Region

#Region " Renderer resizing "

        ''' <summary>
        ''' Each available series' renderer takes the draw area geometry, shifted right by the X
        ''' axis border offset. Bar and donut layout values are then derived per renderer type.
        ''' </summary>
        Private Sub ResizeRenderer()
            If Not m_ChartException Then
                For Index As Integer = 0 To Series.Count - 1
                    Dim Serie As ChartSeries.Serie = Series.Item(Index)
                    If IsAvailable(Serie) Then
                        Dim Renderer As ChartRenderer = Serie.RenderHint.Renderer
                        Renderer.m_Pos = m_DrawArea.m_Pos
                        Renderer.m_Size = m_DrawArea.m_Size
                        Renderer.m_Pos.X += m_Axes.m_X.m_BorderOffset
                        Renderer.m_Size.Width -= m_Axes.m_X.m_BorderOffset

                        Select Case Renderer.m_Type
                            Case ChartRenderer.Type.StackedBar
                                ' A stacked bar draws one bar per step, using the full step width.
                                Renderer.m_BarCount = 1
                                Renderer.m_BarWidth = m_Axes.m_X.WidthBetweenStep

                            Case ChartRenderer.Type.Bar
                                ' A bar series gets one bar per data row only when it has rows and
                                ' a legend. For example, with a step of 50 and 3 rows, 50 Mod 3 =
                                ' 2, so the offset is 1, the width shrinks by 2 and each bar is
                                ' Floor(50/3)=16 wide, centring the spare pixels.
                                If Serie.m_Datarows.Count() <= 0 OrElse Not Serie.HasLegend Then
                                    Renderer.m_BarCount = 1
                                Else
                                    Renderer.m_BarCount = Serie.m_Datarows.Count()
                                End If
                                Dim BarOffset As Integer = (m_Axes.m_X.WidthBetweenStep Mod Renderer.m_BarCount) \ 2
                                Renderer.m_Pos.X += BarOffset
                                Renderer.m_Size.Width -= 2 * BarOffset
                                Renderer.m_BarWidth = CInt(Math.Floor(m_Axes.m_X.WidthBetweenStep / Renderer.m_BarCount))

                            ' The donut fits the shorter side of the draw area. For a 300x200
                            ' area, DonutArea is 200, the margin is 20, the size is 160 and the
                            ' hole is 16. With 4 rings, each ring is (80-16)/4=16 thick.
                            Case ChartRenderer.Type.Donut
                                Renderer.m_DonutCount = Serie.m_X.Count
                                Dim DonutArea As Integer
                                If m_DrawArea.m_Size.Width > m_DrawArea.m_Size.Height Then
                                    DonutArea = m_DrawArea.m_Size.Height
                                Else
                                    DonutArea = m_DrawArea.m_Size.Width
                                End If
                                Renderer.m_DonutSpaceFromChartArea = DonutArea \ 10
                                Renderer.m_DonutSize = DonutArea - Renderer.m_DonutSpaceFromChartArea * 2
                                Renderer.m_DonutMiddleSpace = Renderer.m_DonutSize \ 10
                                Renderer.m_DonutDataRowSize = CInt((Renderer.m_DonutSize / 2 - Renderer.m_DonutMiddleSpace) / Renderer.m_DonutCount)
                        End Select
                    End If
                Next
            End If
        End Sub

#End Region

#Region " Fonts (SelectionDialogs)"
#End Region

#Region " Control drawing "

#End Region


#Region " Draggin/selection "

#End Region

#Region " OnPropertyChange "

        ' Note: NEW structure and call-order! 

        Protected Overrides Sub OnLeaveEditmode()
            ' Drops the reference taken in OnFillEditProperties.
            m_Edititem = Nothing
        End Sub

        ''' <summary>
        ''' Pushes the current settings into the edit panel. m_IgnorePropertyChange stays set for
        ''' the whole fill, and the Finally block clears it even if a step throws.
        ''' </summary>
        Protected Overrides Sub OnFillEditProperties(ByRef EditItem As BusinessObjects.BusinessItem)
            m_Edititem = EditItem
            Try
                m_IgnorePropertyChange = True
                TBChanged(EditItem, EditModeType.Fill, Nothing)
                TitleChanged(EditItem, EditModeType.Fill, False, False, True)
                ' The axis list is filled before SetAxis selects m_SelectedAxis in it.
                EditControlChangedInner(EditItem.Host, "ListAxis", True, True, GetAxisList())
                SetAxis(EditItem, m_SelectedAxis)
                EditPropertyChangedInner(EditItem.Properties, "Style", m_Style, False, Nothing)
                ' The two time-scale properties receive whether the style is Normal as their
                ' fourth argument.
                EditPropertyChangedInner(EditItem.Properties, "TimeScaleLegendSQL", m_TimeScale_Legend_SQL, m_Style = Style.Normal, Nothing)
                EditPropertyChangedInner(EditItem.Properties, "TimeScaleLegendValueFormat", m_TimeScale_Legend_TransFormat, m_Style = Style.Normal, Nothing)
                ChangeSeriesList(EditItem)
                QuerySerieButtons()
            Finally
                m_IgnorePropertyChange = False
            End Try
            ' The toolbar is configured only after the ignore flag has been cleared.
            ConfigureTB()
        End Sub

#Region " Selecting itemtypes (fields) "

#End Region

#Region " Edit-Field : Mapping "

#End Region

#End Region

    End Class
End Namespace
