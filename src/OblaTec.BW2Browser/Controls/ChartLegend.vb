' Draws a chart's legend as a clipped vertical list of series captions and colour swatches, and
' finds the full text for tooltips when a caption is too wide. SerieLegend objects are kept in
' m_Data. Refresh and GetToolTip walk that list with the same row layout: one m_SquareWidth-high
' row per caption and per entry, plus a spacer row after each visible legend. A change to the
' layout in one of them has to be made in the other. Visible checks the chart's series to decide
' whether anything is drawn, and the stream methods persist only an entry count.
Imports OblaTec.BW2Browser.Forms

Namespace Controls

    Class ChartLegend
        Implements IDisposable


        ''' <summary>
        ''' Legend data for one chart series: m_Entries holds the Info rows that Refresh draws as
        ''' swatches, and m_Nodes holds the chart nodes reached through Count and Item.
        ''' </summary>
        Friend Class SerieLegend
            Implements IDisposable
            ''' <summary>
            ''' Checked by both Refresh and GetToolTip; a legend with this cleared takes no rows at
            ''' all, not even its spacer row.
            ''' </summary>
            Friend m_Visible As Boolean = True
            Friend m_Entries As New ArrayList()
            Friend m_Nodes As New Chart.Nodes
            Private m_Serie As ChartSeries.Serie


            ''' <summary>
            ''' One legend row: the swatch colour and the text drawn beside it.
            ''' </summary>
            Friend Structure Info
                Friend Caption As String
                Friend Color As System.Drawing.Color
            End Structure


            Public Sub New(ByVal Serie As ChartSeries.Serie)
                m_Serie = Serie
            End Sub
            ''' <summary>
            ''' Nodes are cleared before the references are dropped; Count, Item and GetCaption
            ''' dereference these fields, so none of them can be used afterwards.
            ''' </summary>
            Friend Sub Dispose() Implements System.IDisposable.Dispose
                m_Entries = Nothing
                m_Nodes.Clear()
                m_Nodes = Nothing
                m_Serie = Nothing
            End Sub
            Friend ReadOnly Property Count() As Integer
                Get
                    ' With nodes nested deeper than one level the count comes from
                    ' DataNodesCount(0); otherwise it is the node count less one, so a flat set of
                    ' 5 nodes reports 4.
                    If m_Nodes.MaxLevel > 1 Then
                        Return m_Nodes.DataNodesCount(0)
                    Else
                        Return m_Nodes.Count - 1
                    End If
                End Get
            End Property

            Friend ReadOnly Property Item(ByVal DataPosition As Integer) As Chart.Nodes.Node
                Get
                    ' DataPosition is a data index, so it is mapped to a node index by
                    ' GetDataNodeIndex before the lookup.
                    Return m_Nodes.Item(m_Nodes.GetDataNodeIndex(DataPosition))
                End Get
            End Property
            ''' <summary>
            ''' Joins the value-axis column captions with commas, using a column's m_Name when its
            ''' caption is blank, and only when the series has a legend.
            ''' </summary>
            Friend Function GetCaption() As String
                GetCaption = ""
                If m_Serie.HasLegend Then
                    For Position As Integer = 0 To m_Serie.ColumnsValueAxis.Count - 1
                        Dim Caption As String = m_Serie.ColumnsValueAxis(Position).Caption
                        If Caption = "" Then
                            Caption = m_Serie.ColumnsValueAxis(Position).m_Name
                        End If
                        If GetCaption = "" Then
                            GetCaption = Caption
                        Else
                            GetCaption &= "," & Caption
                        End If
                    Next
                End If
                ' The joined text is mapped through GetCaptionByKey. An empty result falls back to
                ' the series caption alone; otherwise the series caption is appended, so a result
                ' X on series S gives "X (S)".
                GetCaption = m_Serie.m_Series.m_Chart.Container.BusinessItem.GetCaptionByKey(GetCaption)
                If GetCaption = "" Then
                    GetCaption = m_Serie.Caption
                Else
                    GetCaption &= " (" & m_Serie.Caption & ")"
                End If
            End Function
        End Class
        Private m_Chart As Chart
        ''' <summary>
        ''' Gap above the first row; Refresh and GetToolTip use at most a fifth of the legend height
        ''' instead.
        ''' </summary>
        Friend m_UpperBorder As Integer = 5
        Friend m_LeftBorder As Integer = 5
        ''' <summary>
        ''' Height of every row and the horizontal offset of text from its swatch.
        ''' </summary>
        Friend m_SquareWidth As Integer = 15
        Friend m_Data As New ArrayList()
        Friend m_Pos As System.Drawing.Point
        Friend m_Size As System.Drawing.Size
        ''' <summary>
        ''' Text wider than this is offered as a tooltip by GetToolTip.
        ''' </summary>
        Friend m_MaxWidth As Integer = 100
        Friend m_MaxInscriptionWidth As Integer
        Friend m_MaxInscriptionHeight As Integer

        Public Sub New(ByVal Chart As Chart)
            MyBase.New()
            m_Chart = Chart
        End Sub

        Friend Sub Dispose() Implements System.IDisposable.Dispose
            m_Data = Nothing
            m_Chart = Nothing
        End Sub

        Friend Sub WriteToStream(ByRef Writer As System.IO.BinaryWriter)
            ' The leading 0 is what ReadFromStream reads as its height marker, so the count that
            ' follows is always read back. Only one False flag per legend is stored, with no
            ' captions or colours.
            Writer.Write(0)
            Writer.Write(m_Data.Count)
            For Position As Integer = 0 To m_Data.Count - 1
                Writer.Write(False)
            Next
        End Sub

        ''' <summary>
        ''' Reads the WriteToStream layout without keeping it: a negative leading value means no
        ''' count or flags follow.
        ''' </summary>
        Friend Sub ReadFromStream(ByRef Reader As System.IO.BinaryReader)
            Dim Height As Integer = Reader.ReadInt32()
            If Height >= 0 Then
                Dim Entries As Integer = Reader.ReadInt32()
                For Position As Integer = 0 To Entries - 1
                    Reader.ReadBoolean()
                Next
            End If
        End Sub

        ''' <summary>
        ''' Fills the legend background, then draws rows downward until they reach the bottom edge.
        ''' </summary>
        Friend Sub Refresh(ByVal Draw As Forms.Drawing)
            If Visible Then
                Draw.FillRectangle(m_Pos, m_Size)
                Dim SquareRegion As System.Drawing.Region = Nothing
                Try
                    ' Clips to the legend box so that captions wider than m_Size do not spill onto
                    ' the chart.
                    SquareRegion = New System.Drawing.Region(New System.Drawing.Rectangle(m_Pos, m_Size))
                    Draw.SetClip(SquareRegion)
                    ' The swatch is four fifths of the row height: 15 - CInt(3) gives 12, leaving
                    ' a gap before the next row.
                    Dim Margin As Integer = m_SquareWidth - CInt(m_SquareWidth / 5)
                    Dim LeftDraw As Integer = m_Pos.X + m_LeftBorder
                    Dim YPos As Integer = m_Pos.Y + m_UpperBorder
                    ' The top gap is the smaller of m_UpperBorder and a fifth of the height: a
                    ' 20-pixel-high legend starts 4 pixels down, a 100-pixel one 5.
                    If CInt(m_Size.Height / 5) <= m_UpperBorder Then
                        YPos = m_Pos.Y + m_Size.Height / 5
                    End If
                    If YPos >= m_Pos.Y + m_Size.Height Then
                        ' Leaving inside the Try still runs the Finally block, so the clip is
                        ' reset and the region disposed.
                        Exit Sub
                    End If
                    For Position As Integer = 0 To m_Data.Count - 1
                        Dim Legend As SerieLegend = m_Data(Position)
                        If Legend.m_Visible Then
                            Dim Caption As String = Legend.GetCaption
                            ' A heading row per series is drawn only when m_Data holds more than
                            ' one legend and this one has entries.
                            If m_Data.Count > 1 Then
                                If Legend.m_Entries.Count > 0 Then
                                    Draw.DrawString(New System.Drawing.Point(LeftDraw, YPos), Caption, New System.Drawing.Rectangle(LeftDraw, YPos, m_Size.Width, m_SquareWidth))
                                    YPos += m_SquareWidth
                                End If
                            End If
                            For PositionInfo As Integer = 0 To Legend.m_Entries.Count - 1
                                Dim Info As SerieLegend.Info = Legend.m_Entries(PositionInfo)
                                Dim ColorBrush As System.Drawing.SolidBrush
                                ColorBrush = Nothing
                                Try
                                    ' A new brush is made and disposed for each entry, because
                                    ' every swatch has its own colour.
                                    ColorBrush = New System.Drawing.SolidBrush(Info.Color)
                                    Draw.Brush = ColorBrush
                                    Draw.DrawRectangle(LeftDraw, YPos, Margin, Margin)
                                    Draw.FillRectangle(LeftDraw, YPos, Margin, Margin)
                                Finally
                                    If Not ColorBrush Is Nothing Then
                                        ColorBrush.Dispose()
                                    End If
                                End Try
                                ' Text starts one row-height to the right of the swatch, but its
                                ' clip rectangle starts at the swatch.
                                Draw.DrawString(New System.Drawing.Point(LeftDraw + m_SquareWidth, YPos), Info.Caption, New System.Drawing.Rectangle(LeftDraw, YPos, m_Size.Width, m_SquareWidth))
                                YPos += m_SquareWidth
                                If YPos >= m_Pos.Y + m_Size.Height Then
                                    Exit Sub
                                End If
                            Next
                            ' Spacer row between series.
                            YPos += m_SquareWidth
                            If YPos >= m_Pos.Y + m_Size.Height Then
                                Exit Sub
                            End If
                        End If
                    Next
                Finally
                    Draw.ResetClip()
                    If Not SquareRegion Is Nothing Then
                        SquareRegion.Dispose()
                    End If
                End Try
            End If

        End Sub

        ''' <summary>
        ''' True when any series has data, is enabled and keeps its legend visible, and either has a
        ''' legend of its own or is drawn as a pie or donut.
        ''' </summary>
        Friend ReadOnly Property Visible() As Boolean
            Get
                Visible = False
                For Serie As Integer = 0 To m_Chart.Series.Count - 1
                    Dim Item As ChartSeries.Serie = m_Chart.Series.Item(Serie)
                    If Item.HasData AndAlso Item.m_Enabled AndAlso Item.m_Legend.m_Visible Then
                        If Item.HasLegend Then
                            Visible = True
                            Exit For
                        ElseIf Item.RenderHint.Renderer.m_Type = ChartRenderer.Type.Pie OrElse Item.RenderHint.Renderer.m_Type = ChartRenderer.Type.Donut Then
                            Visible = True
                            Exit For
                        End If
                    End If
                    Item = Nothing
                Next
            End Get
        End Property

        Private Sub Add(ByVal Legend As SerieLegend)
            m_Data.Add(Legend)
        End Sub

        ''' <summary>
        ''' Returns Nothing for an index outside m_Data.
        ''' </summary>
        Private ReadOnly Property Item(ByVal Index As Integer) As SerieLegend
            Get
                If Index >= 0 AndAlso Index < m_Data.Count Then
                    Return m_Data(Index)
                End If
            End Get
        End Property
        Private Function GetTextWidth(ByVal Graphic As System.Drawing.Graphics, ByVal Font As System.Drawing.Font, ByVal Text As String) As Integer
            ' Concatenating with an empty string turns Nothing into an empty string before Trim.
            ' Any measuring failure gives a width of 0.
            Text = Text & ""
            Text = Text.Trim()
            Try
                Return Graphic.MeasureString(Text, Font).Width
            Catch
                Return 0
            End Try
        End Function
        ''' <summary>
        ''' Walks the same rows as Refresh and returns a caption only if the point lies over its
        ''' text and the text is wider than m_MaxWidth. Otherwise it returns Nothing.
        ''' </summary>
        Friend Function GetToolTip(ByVal X As Integer, ByVal Y As Integer) As String
            Dim Control As New Forms.BW2PictureBox()
            ' A temporary picture box supplies a Graphics for measuring text in Tahoma 8.
            Dim Graphic As System.Drawing.Graphics = Control.CreateGraphics
            Dim Font As New System.Drawing.Font("Tahoma", 8, System.Drawing.FontStyle.Regular)
            Try
                Dim YPos As Integer = 0
                ' Same top gap as Refresh, with the comparison reversed.
                If CInt(m_Size.Height / 5) > m_UpperBorder Then
                    YPos = m_Pos.Y + m_UpperBorder
                Else
                    YPos = m_Pos.Y + m_Size.Height / 5
                End If
                Dim Margin As Integer = m_SquareWidth - CInt(m_SquareWidth / 5)
                For Position As Integer = 0 To m_Data.Count - 1
                    Dim LeftDraw As Integer = m_Pos.X + m_LeftBorder
                    Dim Legend As SerieLegend = m_Data(Position)
                    If Legend.m_Visible Then
                    If m_Data.Count > 1 AndAlso Legend.m_Entries.Count > 0 Then
                        Dim Caption As String = Legend.GetCaption
                        Dim CaptionWidth As Integer = GetTextWidth(Graphic, Font, Caption)
                        ' The heading's hit area starts at the legend's left edge, not at
                        ' LeftDraw.
                        If New System.Drawing.Rectangle(m_Pos.X, YPos, CaptionWidth, m_SquareWidth).Contains(X, Y) Then
                            If CaptionWidth > m_MaxWidth Then
                                Return Caption
                            End If
                        End If
                        YPos += m_SquareWidth
                    End If
                    For PositionInfo As Integer = 0 To Legend.m_Entries.Count - 1
                        Dim Info As SerieLegend.Info = Legend.m_Entries(PositionInfo)
                        Dim InscriptionWidth As Integer = GetTextWidth(Graphic, Font, Info.Caption)
                        If New System.Drawing.Rectangle(LeftDraw + m_SquareWidth, YPos, InscriptionWidth, m_SquareWidth).Contains(X, Y) Then
                            ' Counts the swatch column too: 5 + 15 + an 85-pixel caption is 105,
                            ' which exceeds 100, so the caption is returned.
                            If m_LeftBorder + m_SquareWidth + InscriptionWidth > m_MaxWidth Then
                                Return Info.Caption
                            End If
                        End If
                        YPos += m_SquareWidth
                    Next
                    YPos += m_SquareWidth
                    End If
                Next
            Finally
                ' The control, its Graphics and the font are released on every path, including the
                ' early returns.
                Control.Dispose()
                Graphic.Dispose()
                Font.Dispose()
            End Try
        End Function

    End Class
End Namespace
