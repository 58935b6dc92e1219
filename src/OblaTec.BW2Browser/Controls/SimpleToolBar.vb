' Lays out, paints and handles input for a toolbar whose items are grouped into cells. Each cell
' can start a new row, and items wrap onto further rows when the width runs out. Arrange measures
' each visible cell's items and sets the content rectangle and control height. CountRows repeats
' the layout walk that OnRefresh paints, so the row count and the painted rows agree; both must
' change together. Mouse handlers track the hovered, pressed and mouse-down items between calls
' and drive tooltips and item actions. Dynamic items from an IToolbarBuilder are added after
' configuration, get first chance at menu clicks and are disposed with the bar.
Imports System.Drawing
Imports System.Windows.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Communication
Imports OblaTec.BW2Browser.Controls.Toolbars
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Skin
Imports OblaTec.BW2Browser.Tools
Imports Newtonsoft.Json
Imports Nortavex.ContainerFactory

Namespace Controls
Public Class SimpleToolBar
    Inherits ToolBar
    ''' <summary>
    ''' Items supplied by the IToolbarBuilder that accepted being added in OnAfterConfiguration;
    ''' they are asked first in OnMenuItemClick and disposed in OnDispose.
    ''' </summary>
    Private dynamicMenuItems As List(Of IToolbarMenuItem)

    Friend WithEvents m_DropDown As DropDown
    ''' <summary>
    ''' Item under the pointer at mouse-down that also allowed the pressed button; painted as
    ''' pressed until mouse-up.
    ''' </summary>
    Private m_MousePressedItem As MenuItemBody
    ''' <summary>
    ''' Item under the pointer at mouse-down, whatever the button; mouse-up runs its action only if
    ''' the pointer is still over it.
    ''' </summary>
    Private m_MouseDownItem As MenuItemBody
    ''' <summary>
    ''' Number of slots m_Cells grows by when AddCell finds the array full.
    ''' </summary>
    Private m_OverHead As Integer = 5
    ''' <summary>
    ''' Backing array for the cells; only the first m_CellCount slots are in use, the rest are spare
    ''' capacity.
    ''' </summary>
    Private m_Cells() As ToolBarCell = {}
    Private m_CellCount As Integer
    Private m_MouseOverItem As MenuItemBody
    Private m_Pressed As Boolean
    Private m_PressedButton As MouseButtons

    Private m_RowCount As Integer
    ''' <summary>
    ''' Area inside the bar borders where rows are laid out; set by Arrange and read by OnRefresh
    ''' and GetCellWidth.
    ''' </summary>
    Private m_ContentRect As Rectangle
    ''' <summary>
    ''' Height of one row in pixels, from the skin's toolbar height times zoom in SetBorderSizes.
    ''' </summary>
    Private m_RowSize As Integer
    Private m_DistBetweenRows As Integer = 2
    ''' <summary>
    ''' m_CellSize is the horizontal gap reserved before a grip or separator cell that does not
    ''' start a row.
    ''' </summary>
    Private m_DistBetweenItems As Integer = 3, m_CellSize As Integer = 5

    Private m_BarPosition As ToolBarPosition
    Private m_LeftBorder As Integer = 0
    Private m_UpperBorder As Integer = 0
    Private m_RightBorder As Integer = 0
    Private m_LowerBorder As Integer = 0
    Private m_ItemLeftBorder As Integer = 2
    Private m_ItemRightBorder As Integer = 2
    Private m_ItemUpperBorder As Integer = 2
    Private m_ItemLowerBorder As Integer = 2

    Private m_Borderstyle As ToolBarBorderStyle
    Private m_DrawSeparators As Boolean = True
    Private m_DrawCaptions As DrawCaptionStyle = DrawCaptionStyle.Particular
    ''' <summary>
    ''' Drawing object used only to measure items in Arrange; its base color follows the container's
    ''' back color.
    ''' </summary>
    Private m_ArrangeDrawing As Drawing
    Private m_SubStyle As String
    Private m_DefaultItemSubStyle As String

    Public Sub New(Container As ControlContainer)
        MyBase.New(Container)
        ' Setting the property runs SetBorderSizes, which fills the border widths and the row
        ' height for the current bar position.
        Borderstyle = ToolBarBorderStyle.Separator
        m_ArrangeDrawing = New Drawing(Me.Container.Backcolor)
        ' The skin's row spacing replaces the field's initial value of 2.
        m_DistBetweenRows = Skin.ControlSkin.GetToolBarDistBetweenRows
        dynamicMenuItems = New List(Of IToolbarMenuItem)
    End Sub

    Private Sub SetColors()
        If m_ArrangeDrawing IsNot Nothing Then
            ' Keeps the measuring drawing's base color in line with the container so measured and
            ' painted items match.
            m_ArrangeDrawing.BaseColor = Container.Backcolor
        End If
    End Sub

    Public Overrides Sub OnDesignStyleChanged()
        SetColors()
        MyBase.OnDesignStyleChanged()
    End Sub


    Friend Overrides Sub NewItem()
        ' Drops all cells and lets OnInit rebuild the first one for the new base menu item.
        ReDim m_Cells(-1)
        m_CellCount = 0
        OnInit()
    End Sub

    Protected Overrides Sub OnDispose()
        ' Errors in the following disposal steps are ignored, so a failure in one step does not
        ' stop the rest.
        On Error Resume Next
        m_ArrangeDrawing.Dispose()
        m_ArrangeDrawing = Nothing
        MyBase.OnDispose()

        For Each dynamicItem As IToolbarMenuItem In dynamicMenuItems
            dynamicItem.Dispose()
        Next

    End Sub

    Protected Overrides Sub OnInit()
        MyBase.OnInit()
        ' Without a base menu item no first cell can be built, since AddCell reads its key and
        ' menus.
        If m_MyMenuItem Is Nothing Then Return
        ' The first cell is created as a grip cell, which AddCell also makes the owner of the base
        ' item's menu bar.
        AddCell(True)
    End Sub

    Protected Overrides Sub OnLeave(ByRef cancel As Boolean)
        ' Leaving the bar closes any open drop-down and releases the reference.
        If m_DropDown IsNot Nothing Then
            m_DropDown.Hide()
            m_DropDown = Nothing
        End If
    End Sub

    Friend ReadOnly Property UpperBoarder As Integer
        Get
            Return m_UpperBorder
        End Get
    End Property

    Friend ReadOnly Property ItemUpperBorder As Integer
        Get
            Return m_ItemUpperBorder
        End Get
    End Property

    ''' <summary>
    ''' Return width of cell.
    ''' </summary>
    ''' <param name="c">Cell to get width for</param>
    ''' <returns>Cell width</returns>
    Public Function GetCellWidth(c As ToolBarCell) As Integer

        ' Sums the horizontal space a cell takes on one row, matching the increments OnRefresh
        ' applies. Example with m_CellSize 5, item borders 2 and item spacing 3: a cell with items
        ' 16 and 24 wide gives 5 + (2+16+3+2) + (2+24+3+2) = 59; a Nothing entry (separator) adds
        ' 2 + 2 = 4.
        With c
            Dim pW = 0
            ' pW starts at 0, so this branch is taken only when the content rectangle starts left
            ' of 0; otherwise the else branch reserves one m_CellSize for any style.
            If pW > m_ContentRect.Left Then
                'Paint separator
                Select Case .RenderStyle
                    Case ToolBarCellStyle.ToolbarGrip
                        pW += m_CellSize
                    Case ToolBarCellStyle.Separator
                        pW += m_CellSize

                End Select
            Else
                pW += m_CellSize
            End If

            For i = 0 To .m_ItemCount - 1
                Dim tbmi = .m_Items(i)
                If tbmi IsNot Nothing Then
                    pW += m_ItemLeftBorder
                    pW += tbmi.m_Size.Width + m_DistBetweenItems
                    pW += m_ItemRightBorder

                Else
                    pW += m_ItemRightBorder + 2
                End If
            Next
            Return pW
        End With


    End Function
    Protected Overrides Sub OnRefresh(Draw As Drawing)
        Dim pY = 0
        ' Nothing is painted without a graphics surface from the drawing session.
        If Draw.GetGraphics() Is Nothing Then
            Return
        End If
        Dim host = Container.Host
        ' The window state comes from the container's host form, or from the business item's host
        ' when the container has none; it stays Nothing, and passes as the default state, if
        ' neither exists.
        Dim toolbarState As FormWindowState? = If(host Is Nothing, Container.BusinessItem?.Host?.GetForm().WindowState, host.GetForm().WindowState)
        ' The background is drawn differently inside a grid, for the application's start item, and
        ' for every other bar.
        If TypeOf Parent Is TreeGrid Then
            Skin.ControlSkin.DrawGridToolBar(Draw, New Rectangle(New Point(0, 0), Size), m_BarPosition, m_Borderstyle, toolbarState.GetValueOrDefault())
        ElseIf Container.BusinessItem Is Application.StartItem Then
            Skin.ControlSkin.DrawBrowserToolBar(Draw, New Rectangle(New Point(0, 0), Size), m_BarPosition, m_Borderstyle, m_SubStyle, toolbarState.GetValueOrDefault())
        Else
            Skin.ControlSkin.DrawToolBar(Draw, New Rectangle(New Point(0, 0), Size), m_BarPosition, m_Borderstyle, m_SubStyle, toolbarState.GetValueOrDefault())
        End If
        ' pY is the top of the first row. Top bars start at the content top. For Left and Right
        ' the content rectangle's horizontal edges are used.
        Select Case m_BarPosition
            Case ToolBarPosition.Top
                pY = m_ContentRect.Top
            Case ToolBarPosition.Bottom
                ' At the bottom, the rows are stacked upward from the lower content edge, so the
                ' first row is placed above the others.
                pY = m_ContentRect.Bottom - Math.Max(1, m_RowCount) * (m_RowSize + m_DistBetweenRows) + m_DistBetweenRows
            Case ToolBarPosition.Left
                pY = m_ContentRect.Left
            Case ToolBarPosition.Right
                pY = m_ContentRect.Right - m_RowSize
        End Select

        Dim pX As Integer = m_ContentRect.Left


        For j = 0 To m_CellCount - 1
            Dim c As ToolBarCell = m_Cells(j)
            ' Empty and hidden cells take no space, the same as in CountRows and in Arrange's
            ' centering total.
            If c IsNot Nothing AndAlso c.Count > 0 Then

                If Not c.Visible Then
                    Continue For
                End If

                With c
                    Dim pW = GetCellWidth(c)
                    ' A cell flagged to wrap starts a new row unless it is already at the start of
                    ' one.
                    If .WrapToolbarRow Then
                        If pX > m_ContentRect.Left Then
                            pX = m_ContentRect.Left
                            pY += m_RowSize + m_DistBetweenRows
                        End If
                    End If


                    ' Cell background covers the cell's full computed width and one row height at
                    ' the current position.
                    If .Backcolor <> Color.Transparent Then
                        Using Brush As New SolidBrush(.Backcolor)
                            Draw.GetGraphics().FillRectangle(Brush, pX, pY, pW, m_RowSize)
                        End Using
                    End If

                    ' Separator lines are drawn only between cells, never before the first cell of
                    ' a row; a grip only reserves the space.
                    If pX > m_ContentRect.Left Then
                        'Paint separator
                        Select Case .RenderStyle
                            Case ToolBarCellStyle.ToolbarGrip
                                pX += m_CellSize
                            Case ToolBarCellStyle.Separator
                                Skin.ControlSkin.DrawSeparator(Draw, pX, pY + 3, pX, pY + m_RowSize - 4, m_SubStyle)
                                pX += m_CellSize

                        End Select
                    End If

                    For m As Integer = 0 To .m_ItemCount - 1
                        Dim tbmi = .m_Items(m)
                        ' The graphics surface is checked again because item refresh calls inside
                        ' this loop may leave it unavailable.
                        If Draw.GetGraphics() Is Nothing Then Return
                        ' A Nothing entry or an item flagged as separator is drawn as a thin
                        ' vertical line.
                        If tbmi Is Nothing OrElse (tbmi.Item IsNot Nothing AndAlso tbmi.Item.IsSeparator) Then
                            'DRAW SEPARATOR
                            Dim extraWidth = 0
                            ' The item after the separator is measured too, so the separator and
                            ' its neighbour move to the next row together.
                            If m < .m_ItemCount - 1 Then
                                Dim tbmiExtraWidth = .m_Items(m + 1)
                                If tbmiExtraWidth IsNot Nothing Then
                                    extraWidth += m_ItemLeftBorder + tbmiExtraWidth.m_Size.Width + m_ItemRightBorder
                                End If
                            End If

                            If pX + m_ItemRightBorder + 2 + extraWidth > m_ContentRect.Right Then
                                'WRAP
                                pX = m_ContentRect.Left - m_ItemLeftBorder
                                pY += m_RowSize + m_DistBetweenRows
                            Else
                                Skin.ControlSkin.DrawSeparator(Draw, pX, pY + 3, pX, pY + m_RowSize - 4, m_SubStyle)
                                pX += m_ItemRightBorder + 2
                            End If

                        Else
                            ' Vertical offset that centres the item in the row; example: row 24,
                            ' item 16 gives 4.
                            Dim tbmiDiff = CInt((m_RowSize / 2) - (tbmi.m_Size.Height / 2))
                            ' The first item of a cell gets no left border, so it sits right after
                            ' the cell gap.
                            If m > 0 Then
                                pX += m_ItemLeftBorder
                            End If

                            Dim tbmiWidth As Integer = m_ItemLeftBorder + tbmi.m_Size.Width + m_ItemRightBorder
                            ' Prevent overflow of toolbar.
                            If pX + tbmiWidth > m_ContentRect.Right Then
                                pX = m_ContentRect.Left
                                pY += m_RowSize + m_DistBetweenRows

                            End If
                            ' Only the hovered item can draw as pressed through m_Pressed; the
                            ' last flag marks the item that took the mouse-down.
                            If m_MouseOverItem Is tbmi Then
                                tbmi.Refresh(Draw, New Point(pX, (pY + tbmiDiff)), True, m_Pressed, m_MousePressedItem Is tbmi)
                            Else
                                tbmi.Refresh(Draw, New Point(pX, (pY + tbmiDiff)), False, False, m_MousePressedItem Is tbmi)
                            End If
                            pX += tbmi.m_Size.Width + m_DistBetweenItems

                            'DRAW RIGHT BORDER
                            pX += m_ItemRightBorder
                        End If


                    Next

                End With
            End If
        Next

    End Sub
    Protected Overrides Sub OnResize(ByRef Position As Point, ByRef Size As Size)
        ' Layout is skipped while updates are suspended; Arrange applies it when they resume.
        If IsUpdateSuspended Then
            Return
        End If

        Select Case m_BarPosition
            Case ToolBarPosition.Top, ToolBarPosition.Bottom

                m_RowCount = CountRows(Size.Width)
                If m_RowCount < 1 Then
                    m_RowCount = 1
                End If
                If Not IsForceStatusBarSize Then
                    ' Height fits all rows plus borders, without spacing after the last row.
                    ' Example: 2 rows of 24, spacing 2, borders 1 and 1 gives 2*26 - 2 + 2 = 52. A
                    ' forced status bar size keeps the height given.
                    Size.Height = m_RowCount * (m_RowSize + m_DistBetweenRows) - m_DistBetweenRows + m_UpperBorder + m_LowerBorder
                End If

            Case ToolBarPosition.Left, ToolBarPosition.Right
                Dim w As Integer = Size.Width - m_LeftBorder - m_RightBorder + m_DistBetweenRows
        End Select
        ' Arrange re-measures the items and applies the final size, which may differ from the size
        ' set above.
        Arrange(Size)
    End Sub

    ''' <summary>
    ''' Same height formula as OnResize, also storing the row count for the given width.
    ''' </summary>
    Public Overrides Function CalculateHeight(Width As Integer) As Integer
        m_RowCount = CountRows(Width)
        If m_RowCount < 1 Then
            m_RowCount = 1
        End If
        Return m_RowCount * (m_RowSize + m_DistBetweenRows) - m_DistBetweenRows + m_UpperBorder + m_LowerBorder
    End Function

    ''' <summary>
    ''' Counts the rows OnRefresh would paint for a given width by repeating its position walk
    ''' without drawing. It reads the items' current m_Size values, so it must be kept step for step
    ''' in line with OnRefresh.
    ''' </summary>
    Private Function CountRows(Width As Integer) As Integer

        ' Widths under 40 pixels always report one row.
        If Width < 40 Then
            Return 1
        End If

        Dim WD As Integer = Width
        Dim HT As Integer = 1 * m_RowSize + m_UpperBorder + m_LowerBorder
        Dim sz As New Size(WD, HT)
        ' Ensure that at least one cell is visible.

        Dim m_ContentRect = New Rectangle(m_LeftBorder + 1, m_UpperBorder, sz.Width - 1 - m_LeftBorder - m_RightBorder, sz.Height - m_UpperBorder - m_LowerBorder)
        Dim RowCount = 1
        Dim pX = m_ContentRect.Left


        For j = 0 To m_CellCount - 1
            Dim c As ToolBarCell = m_Cells(j)
            If c IsNot Nothing AndAlso c.Count > 0 Then
                If Not c.Visible Then
                    Continue For
                End If
                With c
                    If .WrapToolbarRow Then
                        If pX > m_ContentRect.Left Then
                            pX = m_ContentRect.Left
                            RowCount += 1
                        End If
                    End If
                    ' A grip or separator cell that does not start a row reserves m_CellSize, as
                    ' OnRefresh does before drawing.
                    If pX > m_ContentRect.Left Then
                        'Paint separator
                        Select Case .RenderStyle
                            Case ToolBarCellStyle.ToolbarGrip
                                pX += m_CellSize
                            Case ToolBarCellStyle.Separator
                                pX += m_CellSize

                        End Select
                    Else
                        ' The first cell on a row reserves no space, and continuation rows
                        ' start at Left, as in OnRefresh.
                    End If

                    For i = 0 To .m_ItemCount - 1
                        Dim tbmi = .m_Items(i)
                        If tbmi IsNot Nothing Then
                            If i > 0 Then
                                pX += m_ItemLeftBorder
                            End If
                            Dim pW = m_ItemLeftBorder + tbmi.m_Size.Width + m_ItemRightBorder
                            ' Same wrap test as OnRefresh: the full bordered width must fit before
                            ' the right edge of the content.
                            If pX + pW > m_ContentRect.Right Then
                                pX = m_ContentRect.Left
                                RowCount += 1
                            End If
                            pX += tbmi.m_Size.Width + m_DistBetweenItems + m_ItemRightBorder


                        Else
                            'separator or empty BarBody
                            'jump to newline if the separator and following barbody will be out of the content

                            Dim barbodyExtraWidth As Integer = 0
                            If i < .m_ItemCount - 1 Then
                                Dim tbmiNext = .m_Items(i + 1)
                                If tbmiNext IsNot Nothing Then
                                    barbodyExtraWidth += m_ItemLeftBorder + tbmiNext.m_Size.Width + m_ItemRightBorder
                                End If
                            End If

                            ' A separator wraps together with the following item when both do not
                            ' fit, matching OnRefresh.
                            If pX + m_ItemRightBorder + 2 + barbodyExtraWidth > m_ContentRect.Right Then
                                pX = m_ContentRect.Left - m_ItemLeftBorder
                                RowCount += 1
                            Else
                                pX += m_ItemRightBorder + 2
                            End If

                        End If
                    Next
                End With
            End If
        Next
        If RowCount = 0 Then RowCount = 1
        Return RowCount

    End Function
    Friend Overrides Sub Arrange()
        ' Re-lays out at the current size.
        Arrange(MyBase.Size)
    End Sub
    Private Overloads Sub Arrange(Size As Size)

        If IsUpdateSuspended Then Return
        ' Rows are counted before the cells are re-measured below, so this uses the item sizes
        ' from the previous measuring.
        Dim iRows = CountRows(Size.Width)

        Dim WD As Integer = Size.Width
        ' Height formula as in CalculateHeight, written as rows times row size plus the gaps
        ' between rows.
        Dim HT As Integer = iRows * m_RowSize + (iRows - 1) * m_DistBetweenRows + m_UpperBorder + m_LowerBorder
        Dim sz As New Size(WD, HT)
        If IsForceStatusBarSize Then
            sz = New Size(sz.Width, Skin.FormSkin.ForceStatusBarSize)
        End If
        ' When centred, the content rectangle shifts right by half the unused width. Example:
        ' width 401, no borders, visible cells totalling 200: (400 - 200) >> 1 = 100, so content
        ' starts at 101 and is 300 wide.
        If ToolBarItemsLocation = ToolBarItemsLocation.Center Then

            Dim toolBarItemWidth = 375
            Dim iTotalWidth = 0
            For j = 0 To m_CellCount - 1
                Dim c As ToolBarCell = m_Cells(j)

                If c IsNot Nothing AndAlso c.Count > 0 Then
                    If Not c.Visible Then
                        Continue For
                    End If
                    Dim pW = GetCellWidth(c)
                    iTotalWidth += pW
                End If
            Next
            Dim offset = ((sz.Width - 1 - m_LeftBorder - m_RightBorder - iTotalWidth) >> 1)
            m_ContentRect = New Rectangle(m_LeftBorder + 1 + offset, m_UpperBorder, sz.Width - 1 - m_LeftBorder - m_RightBorder - offset, sz.Height - m_UpperBorder - m_LowerBorder)

        Else 'left is the default
            m_ContentRect = New Rectangle(m_LeftBorder + 1, m_UpperBorder, sz.Width - 1 - m_LeftBorder - m_RightBorder, sz.Height - m_UpperBorder - m_LowerBorder)
        End If
        Dim ItemWidth = 200
        Dim ItemBounds As Size

        If m_BarPosition = ToolBarPosition.Top OrElse m_BarPosition = ToolBarPosition.Bottom Then
            ' Items on horizontal bars may be up to 200 wide and as tall as a row minus the item
            ' top and bottom borders.
            ItemBounds = New Size(ItemWidth, m_RowSize - m_ItemUpperBorder - m_ItemLowerBorder)
        Else
            ItemBounds = New Size(m_RowSize - m_ItemLeftBorder - m_ItemRightBorder, ItemWidth)
        End If

        Dim I As Integer


        Try

            If Container IsNot Nothing Then
                ' Items are measured on a temporary graphics surface of the container, inside a
                ' measuring session on m_ArrangeDrawing.
                Dim eGraphics = Container.CreateGraphics()
                If eGraphics IsNot Nothing Then
                    Call m_ArrangeDrawing.StartSession(eGraphics, New Point(), New Size())
                    For I = 0 To m_CellCount - 1
                        ' Only visible cells are measured; hidden cells keep their old item sizes.
                        If m_Cells(I).Visible Then
                            m_Cells(I).SetSize(m_ArrangeDrawing, ItemBounds)
                        End If
                    Next I

                    Call m_ArrangeDrawing.EndSession()
                    Call eGraphics.Dispose()
                End If
            End If

        Catch
        End Try


        ' The control size is written only when the height changes, so a width-only change does
        ' not set Size again.
        If Me.Size.Height <> sz.Height Then
            Me.Size = sz
        End If

    End Sub

    ''' <summary>
    ''' Re-lays out and then asks for a repaint with the new layout.
    ''' </summary>
    Public Overrides Sub Rearrange()
        If IsUpdateSuspended Then Return
        Arrange()
        InvalidateDisplay()
    End Sub
    Private Sub SetBorderSizes()
        ' Border widths come from the skin's padding for the current position and border style.
        Dim bsb = Skin.ControlSkin.ToolBarBorder(m_BarPosition, m_Borderstyle)
        With bsb.Padding
            Select Case m_Borderstyle
                Case ToolBarBorderStyle.None

                    m_LeftBorder = .Left
                    m_UpperBorder = .Top
                    m_RightBorder = .Right
                    m_LowerBorder = .Bottom

                Case ToolBarBorderStyle.Separator

                    m_LeftBorder = .Left
                    m_UpperBorder = .Top
                    m_RightBorder = .Right
                    m_LowerBorder = .Bottom
                    ' Under the Separator style the edge facing the content is set from the
                    ' padding again, giving the same values as above.
                    Select Case m_BarPosition
                        Case ToolBarPosition.Top
                            m_LowerBorder = .Bottom
                        Case ToolBarPosition.Left
                            m_RightBorder = .Right
                        Case ToolBarPosition.Right
                            m_LeftBorder = .Left
                        Case ToolBarPosition.Bottom
                            m_UpperBorder = .Top
                    End Select

                Case ToolBarBorderStyle.Frame

                    m_LeftBorder = .Left
                    m_UpperBorder = .Top
                    m_RightBorder = .Right
                    m_LowerBorder = .Bottom
            End Select

            Select Case m_BarPosition
                Case ToolBarPosition.Top, ToolBarPosition.Bottom
                    ' Row height scales with zoom; example: skin height 24 at zoom 1.25 gives 30.
                    m_RowSize = CInt(Skin.ControlSkin.ToolBarHeight(m_BarPosition, m_SubStyle) * Skin.ControlSkin.Zoom)
                ' Vertical bars leave the row height as it was.
                Case ToolBarPosition.Left, ToolBarPosition.Right

                Case Else
                    ' Any other position value is rejected.
                    Throw New Exception()
            End Select

        End With
    End Sub

    Protected Overrides Sub OnExportLayout(tw As System.Xml.XmlTextWriter, Context As ExportContext)
        If Context Is Nothing Then Return
        Select Case Context.Type
            Case ExportContext.ExportType.Web
                ' For web export, each cell becomes a ToolStrip inside one ToolStripPanel, with
                ' its items exported in order.
                If AvailableInWeb Then
                    tw.WriteStartElement("ToolStripPanel")
                    For i = 0 To CellCount - 1
                        Dim c = Me(i)
                        tw.WriteStartElement("ToolStrip")
                        ' The key is the bar name with the cell index appended, for example a bar
                        ' named Main gives Main0, Main1.
                        tw.WriteAttributeString("Key", Name & i)
                        ' CInt of a Boolean gives -1 for True and 0 for False, so these attributes
                        ' hold -1 or 0.
                        tw.WriteAttributeString("Enabled", CStr(CInt(Enabled)))
                        tw.WriteAttributeString("Grab", CStr(CInt(c.RenderAsNewToolbar)))
                        For Each l In c.m_Items
                            If l Is Nothing Then
                                ' A Nothing entry is written as a ToolItem of type 1, standing for
                                ' a separator.
                                tw.WriteStartElement("ToolItem")
                                tw.WriteAttributeString("Type", "1")
                                tw.WriteEndElement()
                            Else
                                l.ExportLayout(tw, Context)
                            End If
                        Next
                        tw.WriteEndElement()
                    Next
                    tw.WriteEndElement()
                End If
            Case Else
        End Select
    End Sub

    Default Public Overrides ReadOnly Property Cell(Index As Integer) As ToolBarCell
        Get
            Return m_Cells(Index)
        End Get
    End Property
    Public Overrides ReadOnly Property CellCount As Integer
        Get
            Return m_CellCount
        End Get
    End Property
    Friend ReadOnly Property BaseItem() As Tools.MenuItem
        Get
            Return m_MyMenuItem
        End Get
    End Property
    Public Overrides ReadOnly Property Exists(Key As String) As Boolean
        Get
            ' An empty key never matches.
            If Key = "" Then
                Return False

            End If

            ' Cells are scanned only when the base menu item knows the key; the match ignores case
            ' and surrounding spaces.
            If m_MyMenuItem.KeyExists(Key) Then
                For i = 0 To m_CellCount - 1
                    For j = 0 To m_Cells(i).m_ItemCount - 1

                        Dim tbmi = m_Cells(i).m_Items(j)
                        If tbmi IsNot Nothing Then
                            If tbmi.Item IsNot Nothing Then
                                If String.Equals((tbmi.Item.Key & "").Trim(), Key.Trim(), StringComparison.InvariantCultureIgnoreCase) Then
                                    Return True
                                End If
                            End If
                        End If

                    Next
                Next

            End If
            Return False
        End Get
    End Property
    Overrides Property DrawCaptions As DrawCaptionStyle
        Get
            Return m_DrawCaptions
        End Get
        Set
            ' A new caption style changes item widths, so the bar is re-arranged.
            If m_DrawCaptions = Value Then Return
            m_DrawCaptions = Value
            Arrange()
        End Set
    End Property
    Public Overrides Property BorderStyle As ToolBarBorderStyle
        Get
            Return m_Borderstyle
        End Get
        Set
            If m_Borderstyle = Value Then Return
            m_Borderstyle = Value
            ' Border widths and row height depend on the style, so they are recomputed; the caller
            ' re-arranges.
            SetBorderSizes()
        End Set
    End Property
    Overrides Property BarPosition As ToolBarPosition
        Get
            Return m_BarPosition
        End Get
        Set

            If m_BarPosition = Value Then Return
            m_BarPosition = Value
            ' Border widths and row height depend on the position, so they are recomputed.
            SetBorderSizes()
        End Set
    End Property

    Property SubStyle As String
        Get
            Return m_SubStyle
        End Get
        Set
            m_SubStyle = Value
        End Set
    End Property
    Overrides Property DefaultItemSubStyle As String
        Get
            Return m_DefaultItemSubStyle
        End Get
        Set
            m_DefaultItemSubStyle = Value
        End Set
    End Property
    Protected Overrides Sub OnMouseDown(x As Integer, y As Integer, Button As MouseButtons)

        If Not Enabled Then Return
        ' The button is kept so mouse-up can pass it on, since OnMouseUp does not receive one.
        m_PressedButton = Button
        m_MouseDownItem = m_MouseOverItem
        ' Pressed state is shown only when the hovered item accepts this button.
        If m_MouseOverItem IsNot Nothing AndAlso m_MouseOverItem.AllowButtonPressed(Button) Then
            m_MousePressedItem = m_MouseOverItem
            m_Pressed = True
            InvalidateDisplay()
        End If
    End Sub
    Protected Overrides Sub OnMouseUp(x As Integer, y As Integer)

        If Not Enabled Then Return
        ' State is cleared before the action runs, so a repaint or error inside the action sees no
        ' pressed item.
        Dim downItem = m_MouseDownItem
        m_MouseDownItem = Nothing
        m_MousePressedItem = Nothing
        m_Pressed = False
        InvalidateDisplay()
        If m_MouseOverItem Is Nothing Then
            ' A release over an empty part of the bar raises the bar's own click with the recorded
            ' button.
            RaiseClick(Nothing, m_PressedButton)
            Return
        End If
        ' The item's action fires on release, only when the pointer is still over the item that
        ' was under it at mouse-down, using the button recorded at mouse-down.
        If m_MouseOverItem IsNot downItem Then Return
        ' The item's action runs through its MouseDown handler at release time.
        m_MouseOverItem.MouseDown(x, y, m_PressedButton)
    End Sub
    Protected Overrides Sub OnMouseMove(x As Integer, y As Integer)
        Dim MenuItem As MenuItemBody

        ' Localize variables
        Dim i As Integer

        ' Search for mouse over item
        For i = 0 To m_CellCount - 1
            ' Hit-testing uses each item's stored position and size; the first match in cell order
            ' wins.
            With m_Cells(i)
                If Not .Visible Then Continue For

                Dim j As Integer

                ' Search in cell for item
                For j = 0 To .m_ItemCount - 1
                    If .m_Items(j) IsNot Nothing Then
                        ' Does the rectangle contain the mouse pointer?
                        Dim p = New Rectangle(.m_Items(j).m_Position, .m_Items(j).m_Size)
                        If p.Contains(x, y) Then
                            ' Yes, set item and break
                            MenuItem = .m_Items(j)
                            Exit For
                        End If
                    End If
                Next

                ' Check break
                If MenuItem IsNot Nothing Then
                    Exit For
                End If
            End With
        Next

        ' Does the item supply buttons?
        Dim SuppliesButtons = (TypeOf MenuItem Is DropDownButtonBody OrElse TypeOf MenuItem Is DatePickerBody OrElse TypeOf MenuItem Is ColorPickerBody OrElse MenuItem IsNot Nothing AndAlso MenuItem.Item.ShowAdditionalButton)
        Dim IsMouseOverItem = MenuItem Is m_MouseOverItem
        ' Redraw?
        If Not IsMouseOverItem OrElse SuppliesButtons Then

            ' Assign new values
            m_Pressed = m_MousePressedItem Is MenuItem
            m_MouseOverItem = MenuItem

            ' Redraw
            InvalidateDisplay()

            ' Mouse over new item?
            If IsMouseOverItem Then Return

            ' Do we have a menuitem?
            If MenuItem IsNot Nothing Then

                ' Is there a tool tip text?
                If MenuItem.Item.m_CurrentToolTipText <> "" Then

                    ' Set text to be showed
                    Container.ToolTipTextActivate(MenuItem.Item.m_CurrentToolTipText)
                Else

                    ' Do we allow captions?
                    If TypeOf MenuItem Is BarBody AndAlso Not DirectCast(MenuItem, BarBody).m_DrawCaption OrElse DrawCaptions = DrawCaptionStyle.No AndAlso MenuItem.Item.CurrentCaption <> "" Then
                        ' Info items never get their caption as a tooltip.
                        If Not TypeOf MenuItem Is InfoBody Then

                            ' Yes, do so
                            Container.ToolTipTextActivate(MenuItem.Item.CurrentCaption)
                        End If
                    Else
                        ' No, close tooltip
                        Container.ToolTipTextDeActivate()
                    End If
                End If
            Else
                ' No item, close tooltip
                Container.ToolTipTextDeActivate()
            End If
        End If
    End Sub


    Protected Overrides Sub OnMouseLeave()
        ' Nothing changes if no item was hovered.
        If m_MouseOverItem Is Nothing Then Return

        Dim IsOverPreviousItem = m_MouseOverItem IsNot Nothing
        Dim WasPressed = m_Pressed

        m_Pressed = False
        m_MouseOverItem = Nothing

        ' The hover state is reset even when disposed; only the tooltip close and repaint need a
        ' live container and box.
        If Disposed Then Return
        If Container Is Nothing Then Return
        If Container.Box Is Nothing Then Return

        Container.ToolTipTextDeActivate()
        InvalidateDisplay()

    End Sub

    Public Overrides Sub AddSeparator(Cell As Integer)
        If Cell < 0 OrElse Cell > m_CellCount - 1 Then Throw New ArgumentException()
        ' A Nothing entry in a cell stands for a separator.
        m_Cells(Cell).Add(Nothing)
    End Sub
    Public Overrides Function AddCell(Optional RenderAsNewToolbar As Boolean = False) As Integer
        ' When the array is full it grows by m_OverHead slots: an empty array (upper bound -1)
        ' gets 5 slots, a full 5-slot array gets 10.
        If m_Cells.Length <= m_CellCount Then
            ReDim Preserve m_Cells(m_Cells.GetUpperBound(0) + m_OverHead)
        End If

        Dim c As ToolBarCell
        ' The first cell's bar takes the base item's key and becomes that item's assigned bar;
        ' later cells get their own unattached bars.
        If m_CellCount = 0 Then
            'Create a menubar...
            Dim mb As New MenuBar With {
            .m_Key = m_MyMenuItem.Key
        }

            'Set menubar as children of this menuitem...
            m_MyMenuItem.AssignedBar = mb

            'Create a new toolbarcell
            c = New ToolBarCell(Me, m_MyMenuItem, mb)

        Else
            Dim mb As New MenuBar
            c = New ToolBarCell(Me, m_MyMenuItem, mb)
        End If


        ' A new-toolbar cell draws with a grip gap; other cells draw a separator before them.
        If RenderAsNewToolbar Then
            c.RenderStyle = ToolBarCellStyle.ToolbarGrip
        Else
            c.RenderStyle = ToolBarCellStyle.Separator
        End If

        m_Cells(m_CellCount) = c
        m_CellCount += 1
        ' The cell stores its own index, which is also the returned value.
        c.m_CellIndex = m_CellCount - 1
        Return m_CellCount - 1

    End Function
    Public Overrides Function AddProgressBar(Key As String, Size As Integer, Optional cell As Integer = 0) As ProgressMenuItem
        ' The cell must already exist; indexes outside 0 to CellCount-1 are rejected.
        If cell < 0 OrElse cell > m_CellCount - 1 Then Throw New ArgumentException()
        Dim p = New ProgressMenuItem(m_MyMenuItem.Menus, Key, Size)
        ' Items flagged as added directly are the ones Clear(True) removes from the base menu
        ' item.
        p.m_AddedDirect = True
        p.SetSize(Size)
        Add(p, cell)
        ' The bar is re-laid out at once so the new item's size counts in rows and height.
        OnResize(Position, Me.Size)
        Return p
    End Function

    Public Overrides Sub Add(Key As String, CaptionKey As String, PictureID As String, ToolTipTextKey As String, Optional ShowCaption As Boolean = False, Optional Cell As Integer = 0)
        If Cell < 0 OrElse Cell > m_CellCount - 1 Then Throw New ArgumentException()
        Dim m = New Tools.MenuItem(m_MyMenuItem.Menus, Key, PictureID)
        m.SetToolTipTextKey(ToolTipTextKey)
        m.SetCaptionKey(CaptionKey)
        m.m_AddedDirect = True
        Add(m, Cell)
        ' The new body is taken as the last item of the cell, and its caption flag is set from
        ' ShowCaption.
        m_Cells(Cell).m_Items(m_Cells(Cell).m_ItemCount - 1).m_DrawCaption = ShowCaption
        OnResize(Position, Size)


    End Sub
    Public Overrides Sub Add(Key As String, Size As Integer, CaptionKey As String, Optional ToolTipTextKey As String = "", Optional Cell As Integer = 0)
        If Cell < 0 OrElse Cell > m_CellCount - 1 Then Throw New ArgumentException()
        Dim p = New InfoMenuItem(m_MyMenuItem.Menus, Key, Size)

        p.SetCaptionKey(CaptionKey)
        p.SetToolTipTextKey(ToolTipTextKey)
        p.SetSize(Size)
        p.m_AddedDirect = True
        Add(p, Cell)
        OnResize(Position, Me.Size)
    End Sub

    Public Overrides Sub Add(Item As Tools.MenuItem, Optional ShowCaption As Boolean = False, Optional Cell As Integer = 0)
        If Cell < 0 OrElse Cell > m_CellCount - 1 Then Throw New ArgumentException()
        If m_CellCount = 0 Then
            AddCell(True)
        End If
        m_Cells(Cell).AddToLayout(Item, ShowCaption)
        OnResize(Position, Size)
    End Sub

    ''' <summary>
    ''' Adds without index checks or re-layout; callers check the cell and call OnResize afterwards.
    ''' </summary>
    Private Overloads Sub Add(Item As Tools.MenuItem, Cell As Integer)
        If m_CellCount = 0 Then
            AddCell(True)
        End If
        m_Cells(Cell).Add(Item)
    End Sub
    Public Overrides Sub AddAtPosition(Item As Tools.MenuItem, Position As Integer, Optional ShowCaption As Boolean = False, Optional Cell As Integer = 0)
        If Cell < 0 OrElse Cell > m_CellCount - 1 Then Throw New ArgumentException()
        If m_CellCount = 0 Then
            AddCell(True)
        End If
        m_Cells(Cell).AddAtPosition(Item, Position, ShowCaption)
        OnResize(Me.Position, Size)
    End Sub

    Public Overrides Sub Clear(Optional RemoveItems As Boolean = False)
        If RemoveItems Then
            ' With RemoveItems, only children created through this bar's Add helpers are removed
            ' from the base menu item.
            For Each m In m_MyMenuItem.GetChildren
                If m IsNot Nothing Then
                    If m.m_AddedDirect Then
                        m.Remove()
                    End If
                End If
            Next
        End If

        ' Every cell's layout is emptied; the cells themselves remain.
        For i = 0 To m_CellCount - 1
            m_Cells(i).m_Layout.Clear()
        Next
    End Sub

    Public Overrides Sub AddSeparatorAfter(item As Tools.MenuItem, Optional cell As Integer = 0)
        ' Inserts a separator directly after the item's position in the given cell's layout.
        Dim i = m_Cells(cell).m_Layout.GetPosition(item)
        m_Cells(cell).m_Layout.AddAtPosition(Nothing, i + 1)
    End Sub


    Sub AddAfter(item As Tools.MenuItem, itemPosAfter As Tools.MenuItem, Optional cell As Integer = 0)
        Dim i As Integer = m_Cells(cell).m_Layout.GetPosition(itemPosAfter)
        m_Cells(cell).m_Layout.AddAtPosition(item, i + 1)

    End Sub

    Public Overrides Sub Remove(item As Tools.MenuItem)
        ' Only the first cell's layout is searched.
        m_Cells(0).m_Layout.Remove(item)
    End Sub

    Protected Overrides Function GetItemName() As String
        ' Inside a form host the name is StatusBar when this bar is the host's status bar,
        ' otherwise Item.
        If TypeOf Parent Is FormHost Then
            Dim r = "Item"
            If Me Is DirectCast(Parent, FormHost).StatusBar Then
                r = "StatusBar"
            End If
            Return r
        Else
            Return If(Parent Is Nothing, Name, Parent.Name)
        End If
    End Function

    Public Overrides Function GetPosition(item As Tools.MenuItem, Optional cell As Integer = 0) As Integer
        Return m_Cells(cell).m_Layout.GetPosition(item)
    End Function

    Public Overrides Sub CleanUpSeparators()
        For i = 0 To m_CellCount - 1
            m_Cells(i).m_Layout.CleanUpSeparators()
        Next
    End Sub

    Public Overrides Function ContainsMenuItem(key As String) As Boolean
        For cellCounter As Integer = 0 To Me.m_CellCount - 1
            For Each mi As Tools.MenuItem In Me.m_Cells(cellCounter).m_Layout.m_Items
                ' Exact key match; Nothing entries (separators) compare as no match.
                If (mi?.Key = key) Then Return True
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Width left over on a single row of a horizontal bar; vertical bars report 0. Each
    ''' non-Nothing cell counts m_CellSize plus its items as in GetCellWidth. Example: bar 300 wide
    ''' with one cell of item widths 16 and 24 (59 in total) leaves 241.
    ''' </summary>
    Public Function GetEmptyWidth() As Integer
        If m_BarPosition <> ToolBarPosition.Top AndAlso m_BarPosition <> ToolBarPosition.Bottom Then Return 0

        Dim pX = 0
        For j = 0 To m_CellCount - 1

            Dim c As ToolBarCell = m_Cells(j)
            If c Is Nothing Then
                Continue For
            End If

            With c
                pX += m_CellSize
                For i = 0 To .m_ItemCount - 1

                    Dim tbmi = .m_Items(i)
                    If tbmi IsNot Nothing Then
                        pX += m_ItemLeftBorder
                        pX += tbmi.m_Size.Width + m_DistBetweenItems
                        pX += m_ItemRightBorder
                    Else
                        pX += m_ItemRightBorder + 2
                    End If

                Next
            End With
        Next
        Return Size.Width - pX

    End Function
    Private Sub m_DropDown_Click(sender As DropDown, Value As Object) Handles m_DropDown.Click
        ' The click is passed on to the bar body that owns the drop-down, if it still has one.
        sender.m_barBody?.RaiseOnDropDownClicked(sender, Value)

    End Sub

    Protected Overrides Function OnKeyUp(KeyCode As Integer, ControlPressed As Boolean, ShiftPressed As Boolean, AltPressed As Boolean) As Boolean


    End Function

    Protected Overrides Sub OnKeyDown(KeyCode As Integer, ControlPressed As Boolean, ShiftPressed As Boolean, AltPressed As Boolean)


    End Sub

    Public Overrides Function GetContextMenuStartingPoint(FromCell As Integer, MenuItemKey As String) As Point
        ' Returns the screen point under the bar's bottom edge at the item's x offset; for an
        ' unknown key the function returns the default Point.
        Dim b = Me(FromCell).GetItemByKey(MenuItemKey)
        If b IsNot Nothing Then
            Dim pos = b.m_Position
            Dim x = Rect.X + pos.X
            Dim y = Rect.Y + Rect.Height
            Return Container.Box.PointToScreen(New Point(x, y))
        End If
    End Function

    Protected Overrides Sub OnMenuItemClick(Key As String, button As MouseButtons)
        For Each dynamicItem As IToolbarMenuItem In dynamicMenuItems
            ' The first dynamic item that handles the key ends the routing; otherwise the base
            ' class handles it.
            If dynamicItem.OnMenuClick(Key) Then Return
        Next

        MyBase.OnMenuItemClick(Key, button)
    End Sub

    Public Overrides Sub OnAfterConfiguration()
        MyBase.OnAfterConfiguration()
        ' The builder is looked up through the container factory and asked for the items meant for
        ' this bar.
        Dim toolbarMenuItems As List(Of IToolbarMenuItem) = GetItem(Of IToolbarBuilder)(Nothing).GetItems(Me).ToList()

        For Each toolbarItem As IToolbarMenuItem In toolbarMenuItems
            ' Only items that added themselves are kept, for click routing and disposal.
            If toolbarItem.AddToToolbar(Me) Then
                dynamicMenuItems.Add(toolbarItem)
            End If
        Next

    End Sub

End Class
End Namespace
