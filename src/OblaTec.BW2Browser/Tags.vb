' Turns item IDs into drawable tag chips and lays them out in a row. CreateTags resolves each ID
' to its business object info, caption, icon and link flag. CalculateTags lets narrow tags keep
' their natural width while wide tags share the leftover, then positions each tag from the left or
' right edge, and Draw paints the tags. The second CalculateTags applies the same width split to
' TagBase items without positioning them.
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Infos
Imports Nortavex

Public Class Tags
    Public Shared TagSpaceBetween As Integer = 5
    Public Shared TagMarginLeft As Integer = 2
    Public Shared TagMarginRight As Integer = 2
    Public Shared TagIconWidth As Integer = 12
    Public Shared TagIconSpaceBetween As Integer = 1
    Public Shared TagMinWidth As Single = 16


    ''' <summary>
    ''' Returned for null or empty input, so callers may receive this shared instance and must not
    ''' write into it.
    ''' </summary>
    Public Shared ReadOnly EmptyTags As Tag() = New Tag() {}

    Public Shared Function CreateTags(ByVal tb As Table, ByVal ids As Int64(), Optional ByVal format As String = "Short") As Tag()
        If ids Is Nothing OrElse ids.Length = 0 Then
            Return EmptyTags
        End If

        ' Lazy so that the text service is only resolved when a caption is missing from the
        ' table's translation dictionary.
        Dim itemText = New Lazy(Of IBusinessItemTextService)(Function() ContainerFactory.GetItem(Of IBusinessItemTextService)(Nothing))

        Dim result(ids.GetUpperBound(0)) As Tag
        Dim p = Portal.CurrentInstance
        Dim cnt As Integer = 0
        For i As Integer = 0 To ids.GetUpperBound(0)
            If ids(i) <> 0 Then
                Dim boid As Int64 = p.GetItemBOID(ids(i))
                ' IDs that are zero, or that map to BOID 0 or to an unknown business object info,
                ' are skipped.
                If boid <> 0 AndAlso p.ConfigurationInfo.BusinessObjectInfos.Exists(boid) Then
                    Dim t As New Tag
                    t.ID = ids(i)
                    t.BOI = p.ConfigurationInfo.BusinessObjectInfos(boid)
                    ' Ensures the table's resolved-translation dictionary is filled; a caption
                    ' found there wins over the text service.
                    tb.DoFullTranslation()
                    If (tb.m_fulltranslateResolved IsNot Nothing AndAlso tb.m_fulltranslateResolved.ContainsKey(t.ID)) Then
                        t.Caption = CStr(tb.m_fulltranslateResolved(t.ID))
                    Else
                        t.Caption = itemText.Value.GetText(t.ID, format)
                    End If
                    ' The item's own picture name wins over the business object's picture key; no
                    ' icon is set if the name is not in the image list.
                    Dim picName = p.Cache.GetItemTextPictureName(t.ID)
                    If (picName = "") Then
                        picName = t.BOI.PictureKey
                    End If
                    If ((picName <> "") AndAlso p.Images.Exists(picName)) Then
                        t.Icon = p.Images.GetIcon(picName)
                    End If

                    ' Wrapping Tables in semicolons matches whole tokens only: "a;TerpDimensions"
                    ' becomes ";a;TerpDimensions;" and is not a link, while "terpdimensions2"
                    ' stays a link.
                    If (";" & t.BOI.Tables & ";").IndexOf(";terpdimensions;", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                        t.IsLink = False
                    Else
                        t.IsLink = True
                    End If
                    result(cnt) = t
                    cnt += 1
                End If
            End If
        Next
        ' The array was sized for every ID and filled from index 0; this trims it to the stored
        ' count, and with cnt = 0 the bound is -1, giving an empty array.
        ReDim Preserve result(cnt - 1)
        Return result
    End Function

    Public Shared Sub CalculateTags(ByVal surface As Forms.Drawing, ByVal rect As Rectangle, ByVal items() As Tag, Optional ByVal leftAlign As Boolean = False)
        ' Each tag's fair share after spacing is never below TagMinWidth: a width of 200 with 3
        ' tags gives (200 - 5*2)/3 = 63.33.
        Dim w As Single = Math.Max(TagMinWidth, CSng((rect.Width - TagSpaceBetween * (items.Length - 1)) / items.Length))
        Dim widthAdd As Single = 0
        Dim width As Single = 0
        Dim widthSub As Single = 0

        For i As Integer = 0 To items.GetUpperBound(0)
            ' Natural width is the text width, plus 13 for an icon, plus both margins. widthAdd
            ' collects the slack of narrower tags and widthSub the overflow of wider ones, which
            ' are clamped to the share for now.
            Dim w1 = items(i).GetTextWidth(surface)
            items(i).CalculatedTextWidth = w1
            If (items(i).Icon IsNot Nothing) Then
                w1 += TagIconWidth + TagIconSpaceBetween
            End If
            w1 += TagMarginLeft + TagMarginRight
            items(i).BoundingWidth = w1
            width += w1
            If w1 < w Then
                widthAdd += w - w1
            ElseIf w1 > w Then
                widthSub += w1 - w
                w1 = w
            End If
            items(i).CurrentWidth = w1
        Next

        ' Slack is redistributed only when some tags are narrow and others wide. With a share of
        ' 63.33 and natural widths 30, 100 and 80, the slack of 33.33 is below the overflow of
        ' 53.33. The wide tags then get 63.33 + 33.33*36.67/53.33 = 86.25 and 73.75, which fill
        ' the 190 exactly.
        If (widthAdd > 0 AndAlso widthSub > 0) Then
            For i As Integer = 0 To items.GetUpperBound(0)
                Dim w1 = items(i).BoundingWidth - w
                If (w1 > 0) Then
                    If (widthAdd > widthSub) Then
                        'Enough space available, too show everything
                        items(i).CurrentWidth = items(i).BoundingWidth
                    Else
                        Dim widthD = widthAdd * w1 / widthSub
                        items(i).CurrentWidth += widthD
                        items(i).CurrentWidth = Math.Min(items(i).BoundingWidth, items(i).CurrentWidth)
                    End If
                End If
            Next
        End If

        Dim left As Single = rect.Left
        Dim f As Single = 1

        ' Right alignment starts at rect.Right and steps leftwards, so the first tag is the
        ' rightmost.
        If Not leftAlign Then
            left = rect.Right
            f = -1
        End If
        For i As Integer = 0 To items.GetUpperBound(0)
            ' The pixel width rounds CurrentWidth up and is at least TagMinWidth; each rectangle
            ' sits 1 pixel below rect.Top and is 4 pixels shorter than rect.
            Dim w1 As Integer = Math.Max(CInt(TagMinWidth), CInt(Math.Ceiling(items(i).CurrentWidth)))
            If leftAlign Then
                items(i).Rect = New Rectangle(CInt(left), rect.Top + 1, w1, rect.Height - 4)
            Else
                items(i).Rect = New Rectangle(CInt(left - w1), rect.Top + 1, w1, rect.Height - 4)
            End If
            ' Rect is a field, so Intersect clips it in place to the layout area.
            items(i).Rect.Intersect(rect)
            left += (items(i).CurrentWidth + TagSpaceBetween) * f
        Next
    End Sub

    ''' <summary>
    ''' Paints the tags in array order; Tag.Draw skips any tag whose clipped Rect is narrower than
    ''' TagMinWidth.
    ''' </summary>
    Public Shared Sub Draw(ByVal surface As Forms.Drawing, ByVal items() As Tag)
        For i As Integer = 0 To items.GetUpperBound(0)
            items(i).Draw(surface)
        Next
    End Sub


    ''' <summary>
    ''' Uses the same width split for TagBase items, taking the minimum width and spacing from the
    ''' first item and each natural width from GetVariableWidth plus GetFixedWidth. It sets widths
    ''' only and returns at once for an empty array.
    ''' </summary>
    Public Shared Sub CalculateTags(ByVal g As Graphics, ByVal width As Integer, ByVal items() As TagBase)
        If items.Length = 0 Then Return
        Dim w As Single = Math.Max(CSng(items(0).TagMinWidth), CSng((width - items(0).TagSpaceBetween * (items.Length - 1)) / items.Length))
        Dim widthAdd As Single = 0
        Dim widthSub As Single = 0
        Dim textWidth As Single = 0

        For i As Integer = 0 To items.GetUpperBound(0)
            Dim w1 = items(i).GetVariableWidth(g)
            items(i).CalculatedTextWidth = w1
            w1 += items(i).GetFixedWidth(g)
            items(i).BoundingWidth = w1
            textWidth += w1
            If w1 < w Then
                widthAdd += w - w1
            ElseIf w1 > w Then
                widthSub += w1 - w
                w1 = w
            End If
            items(i).CurrentWidth = w1
        Next

        If (widthAdd > 0 AndAlso widthSub > 0) Then
            For i As Integer = 0 To items.GetUpperBound(0)
                Dim w1 = items(i).BoundingWidth - w
                If (w1 > 0) Then
                    If (widthAdd > widthSub) Then
                        'Enough space available, too show everything
                        items(i).CurrentWidth = items(i).BoundingWidth
                    Else
                        Dim widthD = widthAdd * w1 / widthSub
                        items(i).CurrentWidth += widthD
                        items(i).CurrentWidth = Math.Min(items(i).BoundingWidth, items(i).CurrentWidth)
                    End If
                End If
            Next
        End If
    End Sub

End Class

''' <summary>
''' By default it reports a minimum width of 30, no spacing, and its fixedWidth and variableWidth
''' fields as widths; subclasses can override all four.
''' </summary>
Public Class TagBase
    Public CurrentWidth As Single = 90
    Public BoundingWidth As Single = 0
    Public CalculatedTextWidth As Single = 0
    Public fixedWidth As Single = 0
    Public variableWidth As Single = 0

    Public Overridable ReadOnly Property TagMinWidth As Integer
        Get
            Return 30
        End Get
    End Property
    Public Overridable ReadOnly Property TagSpaceBetween As Integer
        Get
            Return 0
        End Get
    End Property

    Public Overridable Function GetVariableWidth(ByVal g As Graphics) As Single
        Return variableWidth
    End Function
    Public Overridable Function GetFixedWidth(ByVal g As Graphics) As Single
        Return fixedWidth
    End Function
End Class

Public Class Tag
    Public ID As Int64
    Public BOI As Infos.BusinessObjectInfo
    Public IsLink As Boolean = False
    Public Caption As String
    Public TooltipText As String
    Public Icon As Icon

    Public CurrentWidth As Single = 90
    Public BoundingWidth As Single = 0
    Public CalculatedTextWidth As Single = 0
    Public Rect As Rectangle


    ''' <summary>
    ''' Fills and outlines r1 with stepped corners. The entries of m are vertical insets per column:
    ''' the body from Left+2 is inset 1 and column Left+1 is inset 2. The negative last entry leaves
    ''' the outer column unfilled and sets the 4-pixel inset of the side lines.
    ''' </summary>
    Public Shared Sub DrawShape(ByVal surface As Forms.Drawing, ByVal br As Brush, ByVal border As Pen, ByVal r1 As Rectangle)
        Dim m() As Integer = {1, 2, -4}
        Dim h() As Integer = {1, 3}
        surface.GetGraphics.FillRectangle(br, r1.Left + m.Length - 1, r1.Top + m(0), r1.Width - m.Length * 2 + 2, r1.Height - m(0) * 2 + 1)
        For i As Integer = 0 To m.GetUpperBound(0)
            If (m(i) >= 0) Then
                surface.GetGraphics.FillRectangle(br, r1.Left + m.Length - 1 - i, r1.Top + m(i), 1, r1.Height - m(i) * 2 + 1)
                surface.GetGraphics.FillRectangle(br, r1.Right - (m.Length - 1 - i), r1.Top + m(i), 1, r1.Height - m(i) * 2 + 1)
            End If
        Next

        Dim topBottom = Math.Abs(m(m.GetUpperBound(0)))

        surface.GetGraphics.DrawLine(border, r1.Left, r1.Top + topBottom, r1.Left, r1.Bottom - topBottom)
        surface.GetGraphics.DrawLine(border, r1.Right, r1.Top + topBottom, r1.Right, r1.Bottom - topBottom)


        surface.GetGraphics.DrawLine(border, r1.Left + m.Length, r1.Top, r1.Right - m.Length, r1.Top)
        surface.GetGraphics.DrawLine(border, r1.Left + m.Length, r1.Bottom, r1.Right - m.Length, r1.Bottom)

        ' Corner steps: column Left+2 gets a line from Top+1 to Top, and column Left+1 one from
        ' Top+3 to Top+1, mirrored at all four corners.
        For i As Integer = 0 To m.GetUpperBound(0) - 1
            topBottom = Math.Abs(m(i)) - 1
            Dim leftRight = Math.Abs(h(i))
            Dim x As Integer = m.Length - 1 - i
            surface.GetGraphics.DrawLine(border, r1.Left + x, r1.Top + leftRight, r1.Left + x, r1.Top + topBottom)
            surface.GetGraphics.DrawLine(border, r1.Left + x, r1.Bottom - leftRight, r1.Left + x, r1.Bottom - topBottom)
            surface.GetGraphics.DrawLine(border, r1.Right - x, r1.Top + leftRight, r1.Right - x, r1.Top + topBottom)
            surface.GetGraphics.DrawLine(border, r1.Right - x, r1.Bottom - leftRight, r1.Right - x, r1.Bottom - topBottom)
        Next
    End Sub

    Public Sub Draw(ByVal surface As Forms.Drawing)
        If Rect.Width < Tags.TagMinWidth Then Return
        Using br As New Drawing2D.LinearGradientBrush(Rect, surface.BaseColor, Color.PaleTurquoise, Drawing2D.LinearGradientMode.Vertical)
            br.SetBlendTriangularShape(0.3F)


            ' The brush colors become blends of light blue with the surface's base color, so the
            ' fill follows the current surface color.
            br.LinearColors = New Color() {Forms.ColorAndStyle.Blend(Color.LightBlue, surface.BaseColor, 30), Forms.ColorAndStyle.Blend(Color.LightBlue, ControlPaint.LightLight(surface.BaseColor), 50), Forms.ColorAndStyle.Blend(Color.LightBlue, surface.BaseColor, 40)}
            DrawShape(surface, br, Pens.LightGray, Rect)

            Dim ofs As Integer = 0
            If Icon IsNot Nothing Then
                ' The icon is a 12-pixel square 1 pixel inside the left margin; ofs then shifts
                ' the text past the icon and the gap.
                Dim r1 As New Rectangle(Rect.X + 1 + Tags.TagMarginLeft, Rect.Y + 1, Tags.TagIconWidth, Tags.TagIconWidth)
                surface.GetGraphics.DrawIcon(Icon, r1)
                ofs += Tags.TagIconWidth + Tags.TagIconSpaceBetween
            End If
            Dim w = Rect.Width - ofs - Tags.TagMarginLeft - Tags.TagMarginRight

            If (w > 0) Then
                ' Links get a 1-pixel underline along the tag's bottom that is at least 2 pixels
                ' wide.
                If IsLink Then
                    surface.GetGraphics.FillRectangle(surface.FontBrush, Rect.X + 1 + Tags.TagMarginLeft + ofs, Rect.Bottom - 1, Math.Max(2, w), 1)
                End If
                DrawText(surface, Tags.TagMarginLeft + ofs, -1)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Draws Caption right of xoffset, with ellipsis trimming when it does not fit; Finally
    ''' restores the surface's shared trimming setting even if drawing throws.
    ''' </summary>
    Public Sub DrawText(ByVal surface As Forms.Drawing, ByVal xoffset As Integer, ByVal yoffset As Integer)
        Dim wtext = Rect.Width - xoffset - Tags.TagMarginRight
        Dim htext = Rect.Height - yoffset - 2
        Dim textRect = New Rectangle(Rect.Left + xoffset, Rect.Top + 2 + yoffset, wtext, htext)
        Dim prevTrimming = surface.StringFormat.Trimming
        Try
            surface.StringFormat.Trimming = StringTrimming.EllipsisCharacter
            surface.DrawString(textRect, Caption)
        Finally
            surface.StringFormat.Trimming = prevTrimming
        End Try
    End Sub

    ''' <summary>
    ''' Measures with EllipsisPath trimming set only for the call, then restores the previous
    ''' setting.
    ''' </summary>
    Public Function GetTextWidth(ByVal surface As Forms.Drawing) As Single
        Dim prevTrimming = surface.StringFormat.Trimming
        Dim result As Single
        Try
            surface.StringFormat.Trimming = StringTrimming.EllipsisPath
            result = surface.GetTextWidth(Caption)
        Finally
            surface.StringFormat.Trimming = prevTrimming
        End Try
        Return result
    End Function
End Class
