' Lays out a form host's boxes, splitters, bars and scroll bar inside its outer and inner areas,
' and moves the host in and out of layout editing. OnResize stacks the bars, sizes the outer area
' and calls the outer and inner resize handlers. Arrange sizes the containers, then places the
' splitters through ArrangeSplitters and the boxes from the splitter positions for the current
' style. SetEditmode and OnSetEditmode handle edit mode. Entering it saves user settings, writes
' the layout to a memory stream and opens a second business item that shows and edits a copy. That
' item's LeaveEditmode event ends edit mode and can reapply the saved layout.
#If Not LEGACY Then
Imports OblaTec.BW2Browser.Skin
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Binding
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Security
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Forms
Partial Public Class FormHost
    Inherits Control
    Implements IScrollable

#Region "Layout"

    ''' <summary>
    ''' Uses the splitter points m_SplitterPosX and m_SplitterPosY to size and place the numbered
    ''' boxes for the current style. Several style branches can fill the same box. With Quad, for
    ''' example, box 0 is top-left, 1 top-right, 2 bottom-right and 3 bottom-left. Does nothing
    ''' until m_Inner exists.
    ''' </summary>
    Private Sub Arrange()
        If Not (m_Inner Is Nothing) Then
            Dim up As Integer
            Dim bottom As Integer
            Dim width As Integer
            Dim height As Integer
            Dim splitterhalfHsize As Integer
            Dim splitterhalfVsize As Integer

            ' Chained containers arrange themselves as one unit. Otherwise each container's box
            ' resize handler is called directly with no sender, so container sizes are refreshed
            ' before the boxes are placed.
            If Not (m_ChainContainers Is Nothing) Then
                m_ChainContainers.Arrange()
            Else
                If Not (m_Containers Is Nothing) Then
                    For i As Integer = 0 To m_Containers.GetUpperBound(0)
                        m_Containers(i).m_Box_Resize(Nothing, Nothing)
                    Next
                End If
            End If
            up = m_BorderSize
            bottom = m_BorderSize
            ' Only width is reduced by two borders here. Height is reduced by up and bottom, which
            ' both equal m_BorderSize.
            width = m_Inner.ClientSize.Width - m_BorderSize * 2
            height = m_Inner.ClientSize.Height - up - bottom
            SetSplitterSize()
            ' Integer division through "/" yields a Double that VB rounds to even when stored in
            ' an Integer. A 5-pixel splitter gives a half size of 2 and a 7-pixel splitter gives
            ' 4.
            splitterhalfHsize = m_HorizontalSplitterSize / 2
            splitterhalfVsize = m_VerticalSplitterSize / 2
            ' When the horizontal band cannot be moved, upper boxes end exactly at m_SplitterPosY
            ' and lower boxes start at m_SplitterPosY plus the full band height.
            If (m_Current_AllowedVerticalSplitterFeature And SplitterFeature.Move) = 0 Then splitterhalfVsize = 0
            ' Splitters are placed before the boxes. ArrangeSplitters also calls
            ' SetSplitterMinimums, which may settle the splitter positions used below.
            ArrangeSplitters()
            If m_Style = FormHostStyle.SingleBox Then
                m_Boxes(0).Size = New System.Drawing.Size(width, height)
                m_Boxes(0).Location = New System.Drawing.Point(m_BorderSize, up)
            End If
            If m_Style = FormHostStyle.HorizontalDualBox Or m_Style = FormHostStyle.LeftSingleRightDual Then
                ' Left box ends half a splitter before m_SplitterPosX. With ClientSize.Width 600,
                ' border 4, m_SplitterPosX 300 and splitter size 6 (half 3), the width is
                ' 300-3-4=293 at x=4.
                m_Boxes(0).Size = New System.Drawing.Size(m_SplitterPosX - splitterhalfHsize - m_BorderSize, height)
                m_Boxes(0).Location = New System.Drawing.Point(m_BorderSize, up)
            End If
            If m_Style = FormHostStyle.HorizontalDualBox Or m_Style = FormHostStyle.LeftDualRightSingle Then
                ' Right box starts half a splitter after m_SplitterPosX. With the same numbers it
                ' sits at x=303 with width 600-300-3-4=293, so both sides match.
                m_Boxes(1).Size = New System.Drawing.Size(m_Inner.ClientSize.Width - m_SplitterPosX - splitterhalfHsize - m_BorderSize, height)
                m_Boxes(1).Location = New System.Drawing.Point(m_SplitterPosX + splitterhalfHsize, up)
            End If
            If m_Style = FormHostStyle.VerticalDualBox Or m_Style = FormHostStyle.TopSingleBottomDual Then
                ' With client height 400, border 4, m_SplitterPosY 200 and band size 6 (half 3),
                ' the top box is 200-3-4=193 high.
                m_Boxes(0).Size = New System.Drawing.Size(width, m_SplitterPosY - splitterhalfVsize - up)
                m_Boxes(0).Location = New System.Drawing.Point(m_BorderSize, up)
            End If
            If m_Style = FormHostStyle.VerticalDualBox Or m_Style = FormHostStyle.TopDualBottomSingle Then
                ' The lower box starts at 200-3+6=203 and is 400-203-4=193 high, using the same
                ' numbers as the top box.
                m_Boxes(1).Size = New System.Drawing.Size(width, m_Inner.ClientSize.Height - (m_SplitterPosY - splitterhalfVsize + m_VerticalSplitterSize) - bottom)
                m_Boxes(1).Location = New System.Drawing.Point(m_BorderSize, m_SplitterPosY - splitterhalfVsize + m_VerticalSplitterSize)
            End If
            ' In these two styles boxes 1 and 2 share the right column and are split by the
            ' horizontal band.
            If m_Style = FormHostStyle.LeftSingleRightDual Or m_Style = FormHostStyle.Quad Then
                m_Boxes(1).Size = New System.Drawing.Size(m_Inner.ClientSize.Width - m_SplitterPosX - splitterhalfHsize - m_BorderSize, m_SplitterPosY - splitterhalfVsize - up)
                m_Boxes(1).Location = New System.Drawing.Point(m_SplitterPosX + splitterhalfHsize, up)
                m_Boxes(2).Size = New System.Drawing.Size(m_Inner.ClientSize.Width - m_SplitterPosX - splitterhalfHsize - m_BorderSize, m_Inner.ClientSize.Height - (m_SplitterPosY - splitterhalfVsize + m_VerticalSplitterSize) - bottom)
                m_Boxes(2).Location = New System.Drawing.Point(m_SplitterPosX + splitterhalfHsize, m_SplitterPosY - splitterhalfVsize + m_VerticalSplitterSize)
            End If
            ' The full-height right box 1 for this style is set by the dual-box branch above, so
            ' only the left pair is sized here.
            If m_Style = FormHostStyle.LeftDualRightSingle Then
                m_Boxes(0).Size = New System.Drawing.Size(m_SplitterPosX - splitterhalfHsize - m_BorderSize, m_SplitterPosY - splitterhalfVsize - up)
                m_Boxes(0).Location = New System.Drawing.Point(m_BorderSize, up)
                m_Boxes(2).Size = New System.Drawing.Size(m_SplitterPosX - splitterhalfHsize - m_BorderSize, m_Inner.ClientSize.Height - (m_SplitterPosY - splitterhalfVsize + m_VerticalSplitterSize) - bottom)
                m_Boxes(2).Location = New System.Drawing.Point(m_BorderSize, m_SplitterPosY - splitterhalfVsize + m_VerticalSplitterSize)
            End If
            ' Box 1 spans the bottom by way of the VerticalDualBox branch, and boxes 0 and 2 split
            ' the top.
            If m_Style = FormHostStyle.TopDualBottomSingle Then
                m_Boxes(0).Size = New System.Drawing.Size(m_SplitterPosX - splitterhalfHsize - m_BorderSize, m_SplitterPosY - splitterhalfVsize - up)
                m_Boxes(0).Location = New System.Drawing.Point(m_BorderSize, up)
                m_Boxes(2).Size = New System.Drawing.Size(m_Inner.ClientSize.Width - m_SplitterPosX - splitterhalfHsize - m_BorderSize, m_SplitterPosY - splitterhalfVsize - up)
                m_Boxes(2).Location = New System.Drawing.Point(m_SplitterPosX + splitterhalfHsize, up)
            End If
            ' Box 0 spans the top by way of the VerticalDualBox branch, and boxes 1 and 2 split
            ' the bottom.
            If m_Style = FormHostStyle.TopSingleBottomDual Then
                m_Boxes(1).Size = New System.Drawing.Size(m_SplitterPosX - splitterhalfHsize - m_BorderSize, m_Inner.ClientSize.Height - (m_SplitterPosY - splitterhalfVsize + m_VerticalSplitterSize) - bottom)
                m_Boxes(1).Location = New System.Drawing.Point(m_BorderSize, m_SplitterPosY - splitterhalfVsize + m_VerticalSplitterSize)
                m_Boxes(2).Size = New System.Drawing.Size(m_Inner.ClientSize.Width - m_SplitterPosX - splitterhalfHsize - m_BorderSize, m_Inner.ClientSize.Height - (m_SplitterPosY - splitterhalfVsize + m_VerticalSplitterSize) - bottom)
                m_Boxes(2).Location = New System.Drawing.Point(m_SplitterPosX + splitterhalfHsize, m_SplitterPosY - splitterhalfVsize + m_VerticalSplitterSize)
            End If
            If m_Style = FormHostStyle.Quad Then
                m_Boxes(0).Size = New System.Drawing.Size(m_SplitterPosX - splitterhalfHsize - m_BorderSize, m_SplitterPosY - splitterhalfVsize - up)
                m_Boxes(0).Location = New System.Drawing.Point(m_BorderSize, up)
                m_Boxes(3).Size = New System.Drawing.Size(m_SplitterPosX - splitterhalfHsize - m_BorderSize, m_Inner.ClientSize.Height - (m_SplitterPosY - splitterhalfVsize + m_VerticalSplitterSize) - bottom)
                m_Boxes(3).Location = New System.Drawing.Point(m_BorderSize, m_SplitterPosY - splitterhalfVsize + m_VerticalSplitterSize)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Calls Update on every non-null picture box, then on the chain's box or each container's box,
    ''' so the display children are refreshed after layout changes.
    ''' </summary>
    Public Sub UpdateDisplayChildren()
        If Not (m_Boxes Is Nothing) Then
            For Each box As BW2PictureBox In m_Boxes
                If Not (box Is Nothing) Then box.Update()
            Next
        End If
        If Not (m_ChainContainers Is Nothing) Then
            m_ChainContainers.Box.Update()
        Else
            If Not (m_Containers Is Nothing) Then
                For i As Integer = 0 To m_Containers.GetUpperBound(0)
                    m_Containers(i).Box.Update()
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Each splitter gets the larger skin size, SplitterSize(True), when minimize or maximize is
    ''' allowed on it. Otherwise it gets the plain size. The two axes are decided independently from
    ''' the current feature flags.
    ''' </summary>
    Private Sub SetSplitterSize()
        If (m_Current_AllowedHorizontalSplitterFeature And SplitterFeature.Minimize) = SplitterFeature.Minimize OrElse (m_Current_AllowedHorizontalSplitterFeature And SplitterFeature.Maximize) = SplitterFeature.Maximize Then
            m_HorizontalSplitterSize = Skin.ControlSkin.SplitterSize(True)
        Else
            m_HorizontalSplitterSize = Skin.ControlSkin.SplitterSize(False)
        End If
        If (m_Current_AllowedVerticalSplitterFeature And SplitterFeature.Minimize) = SplitterFeature.Minimize OrElse (m_Current_AllowedVerticalSplitterFeature And SplitterFeature.Maximize) = SplitterFeature.Maximize Then
            m_VerticalSplitterSize = Skin.ControlSkin.SplitterSize(True)
        Else
            m_VerticalSplitterSize = Skin.ControlSkin.SplitterSize(False)
        End If
    End Sub
    ''' <summary>
    ''' Places the vertical divider at m_SplitterPosX, the horizontal band at m_SplitterPosY and the
    ''' square center piece for the current style. It reads m_Inner.ClientSize without a null check,
    ''' so m_Inner must exist, as Arrange ensures before calling it.
    ''' </summary>
    Private Sub ArrangeSplitters()
        'arrange the splitters, if any!
        Dim width As Integer
        Dim height As Integer
        Dim splitterhalfHsize As Integer
        Dim splitterHalfCsize As Integer
        Dim splitterHalfVsize As Integer

        'never arrange here without calling windowhelper first
        width = m_Inner.ClientSize.Width - (m_BorderSize * 2)
        ' Unlike Arrange, height subtracts two borders directly, so splitters span the whole inner
        ' area between the borders.
        height = m_Inner.ClientSize.Height - (m_BorderSize * 2)
        SetSplitterSize()
        splitterhalfHsize = m_HorizontalSplitterSize / 2
        splitterHalfCsize = m_CenterSplitterSize / 2
        splitterHalfVsize = m_VerticalSplitterSize / 2
        If (m_Current_AllowedVerticalSplitterFeature And SplitterFeature.Move) = 0 Then splitterHalfVsize = 0
        'aangepast omdat bij minimize of maximize van de hostsplitters ze van plaats veranderen. gelijk zetten met wat bij Host windowhelper wordt bepaald
        SetSplitterMinimums()
        ' Every style with a left/right split gets a full-height divider centered on
        ' m_SplitterPosX. Three-box styles narrow it further down.
        If m_Style = FormHostStyle.HorizontalDualBox OrElse m_Style = FormHostStyle.LeftSingleRightDual OrElse m_Style = FormHostStyle.LeftDualRightSingle OrElse m_Style = FormHostStyle.Quad Then
            m_HorizontalSplitter.Location = New System.Drawing.Point(m_SplitterPosX - splitterhalfHsize, m_BorderSize)
            m_HorizontalSplitter.Size = New Size(m_HorizontalSplitterSize, height)
        End If
        ' Every style with a top/bottom split first gets a full-width band centered on
        ' m_SplitterPosY. The three-box branches below shorten it to one side.
        If m_Style = FormHostStyle.VerticalDualBox OrElse m_Style = FormHostStyle.TopDualBottomSingle OrElse m_Style = FormHostStyle.TopSingleBottomDual OrElse m_Style = FormHostStyle.Quad Then
            m_VerticalSplitter.Location = New System.Drawing.Point(m_BorderSize, m_SplitterPosY - splitterHalfVsize)
            m_VerticalSplitter.Size = New Size(width, m_VerticalSplitterSize)
        End If
        If m_Style = FormHostStyle.LeftSingleRightDual OrElse m_Style = FormHostStyle.LeftDualRightSingle OrElse m_Style = FormHostStyle.TopDualBottomSingle OrElse m_Style = FormHostStyle.TopSingleBottomDual OrElse m_Style = FormHostStyle.Quad Then
            ' The center piece is a square of m_CenterSplitterSize placed just past the crossing
            ' of the two splitters, right of X and below Y.
            m_CenterSplitter.Location = New System.Drawing.Point(m_SplitterPosX + splitterhalfHsize, m_SplitterPosY + splitterHalfVsize)
            m_CenterSplitter.Size = New Size(m_CenterSplitterSize, m_CenterSplitterSize)
        End If
        If m_Style = FormHostStyle.LeftSingleRightDual Then
            ' Here the band only divides the right column, so it starts after the divider and ends
            ' at the right border.
            m_VerticalSplitter.Location = New System.Drawing.Point(m_SplitterPosX + splitterhalfHsize, m_SplitterPosY - splitterHalfVsize)
            m_VerticalSplitter.Size = New Size(m_Inner.ClientSize.Width - m_SplitterPosX - m_BorderSize - splitterhalfHsize, m_VerticalSplitterSize)
        End If
        If m_Style = FormHostStyle.LeftDualRightSingle Then
            ' Here the band only divides the left column, running from the left border up to the
            ' divider.
            m_VerticalSplitter.Location = New System.Drawing.Point(m_BorderSize, m_SplitterPosY - splitterHalfVsize)
            m_VerticalSplitter.Size = New Size(m_SplitterPosX - splitterhalfHsize - m_BorderSize, m_VerticalSplitterSize)
        End If
        If m_Style = FormHostStyle.TopDualBottomSingle Then
            ' Here the divider only separates the top pair, so it stops where the horizontal band
            ' begins.
            m_HorizontalSplitter.Location = New System.Drawing.Point(m_SplitterPosX - splitterhalfHsize, m_BorderSize)
            m_HorizontalSplitter.Size = New Size(m_HorizontalSplitterSize, m_SplitterPosY - splitterHalfVsize - m_BorderSize)
        End If
        If m_Style = FormHostStyle.TopSingleBottomDual Then
            ' Here the divider only separates the bottom pair, starting below the band and running
            ' to the bottom border.
            m_HorizontalSplitter.Location = New System.Drawing.Point(m_SplitterPosX - splitterhalfHsize, m_SplitterPosY + splitterHalfVsize)
            m_HorizontalSplitter.Size = New Size(m_HorizontalSplitterSize, m_Inner.ClientSize.Height - m_BorderSize - m_SplitterPosY - splitterHalfVsize)
        End If

    End Sub
#End Region

#Region "Graphic"
    ''' <summary>
    ''' Stacks the start bar, toolbar and action history bar from the top and puts the status bar at
    ''' the bottom. The scroll bar takes the right edge, and the outer area fills the rest. The
    ''' Position and Size arguments are not read; everything comes from Me.Size and Me.Position.
    ''' </summary>
    Protected Overrides Sub OnResize(ByRef Position As Point, ByRef Size As System.Drawing.Size)
        Dim Height As Integer
        Dim upper As Integer = 0
        Dim Pos As Point
        Dim Dim_Renamed As Size
        Dim ExtraWidth As Integer

        'Common procedures to do when resizing a control.
        If m_Outer IsNot Nothing Then
            'VOOR SHAREPOINT: DIT IS NODIG VOOR DE CRM:
            Height = Me.Size.Height

            ' Each visible top bar adds its height to upper, so the next bar and the outer area
            ' start below it.
            If (m_StartBar.Visible = True) Then
                m_StartBar.Position = New Point(0, 0)
                m_StartBar.Size = New Size(Me.Size.Width, m_StartBar.Size.Height)
                upper = upper + m_StartBar.Size.Height
            End If

            'Resize toolbar if necessary
            If (m_Toolbar.Visible = True) Then
                m_Toolbar.Position = New Point(0, upper)
                m_Toolbar.Size = New Size(Me.Size.Width, m_Toolbar.Size.Height)
                upper = upper + m_Toolbar.Size.Height
            End If
            If m_ActionHistoryBar.Visible = True Then
                m_ActionHistoryBar.Position = New Point(m_ActionHistoryBarLeftBorder, upper + m_ActionHistoryBarUpperBorder)
                m_ActionHistoryBar.Size = New Size(Me.Size.Width - m_ActionHistoryBarLeftBorder - m_ActionHistoryBarRightBorder, m_ActionHistoryBar.Size.Height)
                ' The history bar also reserves its upper and lower margins. Its left and right
                ' margins only narrow it.
                upper += m_ActionHistoryBar.Size.Height + m_ActionHistoryBarUpperBorder + m_ActionHistoryBarLowerBorder
            End If
            ' CInt(True) is -1 in VB, so Math.Abs turns visibility into 1 or 0. With height 600,
            ' bars totaling 54 and a visible 20-pixel status bar, the scroll bar is 526 high.
            m_ScrollV.Size = New Size(16, Height - upper - Math.Abs(CInt(m_StatusBar.Visible)) * m_StatusBar.Size.Height)
            m_ScrollV.Position = New Point(Me.Size.Width - m_ScrollV.Size.Width, upper)

            'Resize status object
            If (m_StatusBar.Visible = True) Then
                m_StatusBar.Position = New Point(0, Me.Size.Height - m_StatusBar.Size.Height)
                m_StatusBar.Size = New Size(Me.Size.Width, m_StatusBar.Size.Height)
            End If
            Pos = Me.Position
            'Extra width to compute the form's client area
            If (m_ScrollV.Visible = True) Then
                ' A visible scroll bar takes its width from the outer area. At width 800 with the
                ' 16-pixel bar, the outer area is 784 wide.
                ExtraWidth = m_ScrollV.Size.Width
            Else
                ExtraWidth = 0
            End If
            Dim_Renamed = New Size(Me.Size.Width - ExtraWidth, Height)
            Pos.Y = Pos.Y + upper
            Dim_Renamed.Height = Dim_Renamed.Height - upper
            If m_StatusBar.Visible Then
                Dim_Renamed.Height = Dim_Renamed.Height - m_StatusBar.Size.Height
            End If

            ' Docked splitters keep a fixed distance from the right or bottom edge, so
            ' m_SplitterPosX becomes the new width minus m_SplitterWidth. This is skipped while a
            ' layout is being applied or while the outer area is hidden.
            If ((Not m_SettingLayout) AndAlso m_Outer.Visible) Then
                If (m_SplitterDockRight) Then
                    m_SplitterPosX = Dim_Renamed.Width - m_SplitterWidth
                End If
                If (m_SplitterDockBottom) Then
                    m_SplitterPosY = Dim_Renamed.Height - m_SplitterHeight
                End If
            End If
            ' The outer area is also shifted down by the container's page rows area height.
            m_Outer.Location = New Point(Pos.X, Pos.Y + Me.Container.PageRowsAreaHeight)
            m_Outer.Size = Dim_Renamed
            ' The resize handlers are invoked directly with the new size instead of waiting for
            ' events.
            Me.m_Outer_Resize(Me.m_Outer, Nothing)
            Me.m_Inner_Resize(Me.m_Inner, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Only the Chain style scrolls vertically. The bar appears when the inner area is taller than
    ''' the outer client area. With an inner height of 1000 and an outer client height of 600, Max
    ''' is 400 and DisplaySize is 600.
    ''' </summary>
    Public Sub CalcScrollVertical()
        If m_Style = FormHostStyle.Chain Then
            Dim Visible As Boolean
            If m_Inner.Height > m_Outer.ClientSize.Height Then
                Visible = True
            Else
                Visible = False
            End If
            If Visible Then
                m_ScrollV.Max = m_Inner.Size.Height - m_Outer.ClientSize.Height
                m_ScrollV.DisplaySize = m_Outer.ClientSize.Height
            End If
            ' A change in visibility changes the outer area's width, so OnResize runs again and
            ' the bar is repainted. Value is reset to 0 in both cases.
            If Visible <> m_ScrollV.Visible Then
                m_ScrollV.Visible = Visible
                If Visible Then
                    m_ScrollV.Value = 0
                Else
                    m_ScrollV.Value = 0
                End If
                OnResize(New Point(0, 0), New Size(0, 0))
                m_ScrollV.InvalidateDisplay()
            End If
        Else
            ' Other styles fit inside the outer area, so the bar is hidden and the boxes are
            ' arranged to the current size.
            m_ScrollV.Visible = False
            Me.Arrange()
        End If
    End Sub

    ''' <summary>
    ''' The layout depends on the host's position as well as its size, so a move is handled as a
    ''' full resize.
    ''' </summary>
    Protected Overrides Sub OnMove(ByRef Position As Point, ByRef Size As Size)
        OnResize(Position, Size)
    End Sub

    ''' <summary>
    ''' Heights are recomputed both before and after Arrange. Arrange runs on current heights, and
    ''' the heights are recomputed again from the arranged result.
    ''' </summary>
    Public Sub Recalculate()
        Containers.RecomputeHeights()
        Containers.Arrange()
        Containers.RecomputeHeights()
    End Sub
    Protected Overrides Sub OnPaint(ByVal g As System.Drawing.Graphics)
        ' Only in edit mode does the host draw its own background and its name at the drawing
        ' rectangle's top-left corner. Splitters are refreshed in every mode.
        If Me.Container.Editmode Then
            Skin.ControlSkin.DrawHostBackGround(g, Rect, Me.Container.Editmode)
            g.DrawString(Name, Skin.ControlSkin.Font, Brushes.Black, DrawingRectangle.X, DrawingRectangle.Y)
        End If
        If m_HorizontalSplitter IsNot Nothing Then m_HorizontalSplitter.Refresh()
        If m_VerticalSplitter IsNot Nothing Then m_VerticalSplitter.Refresh()
    End Sub
#End Region

    ''' <summary>
    ''' Public entry into edit mode. Anyone who is not a solution developer is always sent to
    ''' non-edit mode. The requested state is stored, then OnSetEditmode opens or closes the editor
    ''' item and the layout is redone.
    ''' </summary>
    Friend Sub SetEditmode(ByVal Value As Boolean)
        If Not IsSolutionDeveloper(True) Then Value = False
        If Not Value Then
            If BusinessItem.m_InvalidDefinition Then Value = False
        End If
        m_HostInEditMode = Value
        ' User settings are saved before entering edit mode, so the editor starts from the latest
        ' stored state.
        If Value Then WriteUserSettings()
        OnSetEditmode(Value)
        If Value Then
            OnResize(Position, Size)
            Arrange()
        Else
            ' On leaving edit mode the history bar returns only if it is enabled and holds at
            ' least one item.
            If m_ActionHistoryBarVisible Then
                If m_ActionHistoryBar.ItemCount > 0 Then
                    m_ActionHistoryBar.Visible = True
                Else
                    m_ActionHistoryBar.Visible = False
                End If
            Else
                m_ActionHistoryBar.Visible = False
            End If
            ' OnResize uses Container, for its page rows height, so it runs only when a container
            ' is attached. Arrange always runs.
            If Not (Container Is Nothing) Then
                OnResize(Position, Size)
            End If
            Arrange()
        End If
    End Sub

    ''' <summary>
    ''' Saves at most once per host. m_UserSettingsSaved blocks later calls, and nothing is saved
    ''' without a business item.
    ''' </summary>
    Public Sub SaveUserSettings()
        If m_BusinessItem Is Nothing Then Exit Sub
        If m_UserSettingsSaved Then Exit Sub
        m_UserSettingsSaved = True
        WriteUserSettings()
    End Sub

    ''' <summary>
    ''' Asks every control and container registered in m_ControlNames to save its own settings, then
    ''' saves the host's settings and has the data provider write them. Any exception is traced and
    ''' does not reach the caller.
    ''' </summary>
    Public Sub WriteUserSettings()
        If m_controlDataProvider Is Nothing Then Exit Sub
        Try
            For Each de As System.Collections.Generic.KeyValuePair(Of String, Object) In m_ControlNames
                If TypeOf (de.Value) Is Control Then
                    CType(de.Value, Control).CallSaveUserSettings()
                ElseIf TypeOf (de.Value) Is Container Then
                    CType(de.Value, Container).SaveUserSettings()
                End If
            Next
            SaveSettings()
            'don't do both "writeusersettings-stuff at the same time: multithreading" - leads to disaster
            m_BusinessItem.m_UserSettingsWritten = False
            m_controlDataProvider.WriteUserSettings()
        Catch ex As Exception
            TraceError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only when the requested state differs from m_Editmode, and a host without a business
    ''' item is always sent to false. Entering opens an editor item with a copy of this layout.
    ''' Leaving closes it and reloads the layout if the editor saved it.
    ''' </summary>
    Protected Overridable Sub OnSetEditmode(ByVal Value As Boolean)
        If m_BusinessItem Is Nothing Then Value = False
        If Value <> m_Editmode Then
            m_Editmode = Value
            If m_Editmode Then
                If Not IsSolutionDeveloper(True) Then
                    ' The flag was set above before this check, so it is restored to its earlier
                    ' value here.
                    m_Editmode = Not Value
                    Exit Sub
                End If
                ' Clears the saved-layout flag before editing begins.
                BusinessItem.m_LayoutSaved = False
                WriteUserSettings()
                Dim writer As System.IO.MemoryStream
                Dim binwriter As System.IO.BinaryWriter
                ' GetLayout writes the layout into this stream, which is rewound to position 0 so
                ' the editor's Show reads it from the start.
                writer = New System.IO.MemoryStream
                binwriter = New System.IO.BinaryWriter(writer)
                Try
                    Dim businessitemtoopen As BusinessItem
                    businessitemtoopen = Me.Container.BusinessItem
                    ' The editor item is created or opened through the container's business item
                    ' if there is one, otherwise through this host's own.
                    If businessitemtoopen Is Nothing Then businessitemtoopen = BusinessItem
                    ' If the current history entry is still to be created, a new item is created
                    ' from the business object's ID. Otherwise the existing item is opened for
                    ' writing.
                    If Me.History.m_Items(History.m_ItemPointer).ToCreate Then
                        m_MetaEditItem = businessitemtoopen.CreateItem(m_BusinessItem.BusinessObject.ID, CType(Nothing, Database.DBScript), False)
                    Else
                        m_MetaEditItem = businessitemtoopen.OpenItem(m_BusinessItem.ID, BusinessItem.OpenStyle.OpenForWrite)
                    End If
                    If Not m_MetaEditItem Is Nothing Then
                        m_MetaEditItem.m_MetaParent = Me
                        BusinessItem.InitMetaEditItem(m_MetaEditItem)
                    End If
                    GetLayout(binwriter)
                    writer.Seek(0, IO.SeekOrigin.Begin)
                    m_MetaEditItem.Show(writer)
                    If m_Style = FormHostStyle.Chain Then
                        Dim currentContainer As Container
                        Dim metaContainer As Container
                        Try
                            ' Chained containers are matched by GUID, scanning the editor's chain
                            ' from its first container for each of ours. Containers with no match
                            ' are skipped.
                            currentContainer = m_ChainContainers.FirstContainer
                            While (currentContainer IsNot Nothing)
                                metaContainer = m_MetaEditItem.Host.m_ChainContainers.FirstContainer
                                While (metaContainer IsNot Nothing AndAlso _
                                    metaContainer.GUID <> currentContainer.GUID)
                                    metaContainer = metaContainer.NextContainer
                                End While
                                If metaContainer IsNot Nothing Then metaContainer.CopyFrom(currentContainer)
                                currentContainer = currentContainer.NextContainer
                            End While
                        Catch ex As Exception
                            TraceError(ex)
                        End Try
                    Else
                        ' Other styles copy by index, so the editor host needs at least as many
                        ' containers as this host.
                        For i As Integer = 0 To m_Containers.GetUpperBound(0)
                            m_MetaEditItem.Host.m_Containers(i).CopyFrom(m_Containers(i))
                        Next
                    End If
                    m_MetaEditItem.Host.SetEditmode(True)
                    ' When the editor leaves edit mode, MetaLeaveEditmode runs and ends edit mode
                    ' here too.
                    AddHandler m_MetaEditItem.LeaveEditmode, AddressOf MetaLeaveEditmode
                    ' The flag stays set so that leaving edit mode closes the editor item.
                    m_Editmode = True
                Catch ex As Exception
                    ' On any failure the half-opened editor is closed, the flag is cleared and the
                    ' exception is rethrown to the caller.
                    If Not (m_MetaEditItem Is Nothing) Then
                        m_MetaEditItem.Close()
                        m_MetaEditItem = Nothing
                    End If
                    m_Editmode = False
                    Throw
                Finally
                    ' The writers are closed whether or not opening the editor succeeded.
                    binwriter.Close()
                    writer.Close()
                End Try
            Else
                ' The editor host leaves edit mode first, then the editor item is closed.
                If Not m_MetaEditItem Is Nothing Then
                    If Not m_MetaEditItem.Host Is Nothing Then
                        m_MetaEditItem.Host.SetEditmode(False)
                    End If
                    m_MetaEditItem.Close()
                    ' If the editor saved the layout and the item is not hiding, this host is
                    ' cleared and the layout is applied again.
                    If m_MetaEditItem.m_LayoutSaved Then
                        If m_BusinessItem.m_Hiding = False Then
                            Clear()
                            BusinessItem.SetLayout()
                        End If
                    End If
                    ' The handler is detached before the reference is dropped, so a closed editor
                    ' cannot call back into this host.
                    RemoveHandler m_MetaEditItem.LeaveEditmode, AddressOf MetaLeaveEditmode
                    m_MetaEditItem = Nothing

                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Turns the editor's LeaveEditmode event into SetEditmode(False), which runs the leave branch
    ''' of OnSetEditmode.
    ''' </summary>
    Private Sub MetaLeaveEditmode(ByVal sender As BusinessItem)
        SetEditmode(False)
    End Sub

    ''' <summary>
    ''' Takes the outer box out of the container and repaints the host's rectangle. Refresh painting
    ''' is inhibited on the toolbar and scroll bar before they are hidden.
    ''' </summary>
    Protected Overrides Sub OnEnterEditmode()
        Me.Container.RemoveBox(Me.m_Outer)
        Me.Container.Refresh(Rect)
        Me.m_Toolbar.InhibitRefreshPaint = True
        Me.m_Toolbar.Visible = False
        Me.m_ScrollV.InhibitRefreshPaint = True
        Me.m_ScrollV.Visible = False
    End Sub
    ''' <summary>
    ''' Puts the outer box back and allows refresh painting again. Toolbar and scroll bar visibility
    ''' is not restored here.
    ''' </summary>
    Protected Overrides Sub OnLeaveEditmode()
        Me.Container.AddBox(Me.m_Outer)
        Me.Container.Refresh(Rect)
        Me.m_Toolbar.InhibitRefreshPaint = False
        Me.m_ScrollV.InhibitRefreshPaint = False
    End Sub

    ''' <summary>
    ''' Copies this host's settings into the edit item's properties. An ExtendedFormHost exposes
    ''' window, bar, button and splitter options. Other hosts expose an ID source chosen from the
    ''' top-level controls, plus bar and static item settings.
    ''' </summary>
    Protected Overrides Sub OnFillEditProperties(ByRef EditItem As BusinessItem)
        EditItem.Properties("ShowNavigator").Value = m_ShowNavigator
        If TypeOf Me Is ExtendedFormHost Then
            EditItem.Properties("AllowMaximize").Value = Me.AllowMaximize
            EditItem.Properties("AllowMinimize").Value = Me.AllowMinimize
            EditItem.Properties("AllowHide").Value = Me.AllowHide

            EditItem.Properties("AllowSizeHorizontal").Value = Me.AllowSizeHorizontal
            EditItem.Properties("AllowSizeVertical").Value = Me.AllowSizeVertical
            EditItem.Properties("FormSize.Width").Value = Me.FormSize.Width
            EditItem.Properties("FormSize.Height").Value = Me.FormSize.Height
            EditItem.Properties("FormMinSize.Width").Value = Me.FormMinSize.Width
            EditItem.Properties("FormMinSize.Height").Value = Me.FormMinSize.Height
            EditItem.Properties("Style").Value = Me.Style
            EditItem.Properties("ShowToolBar").Value = Me.ShowToolBar
            EditItem.Properties("ShowMenu").Value = Me.ShowMenu
            EditItem.Properties("ShowStatusBar").Value = Me.ShowStatusBar
            EditItem.Properties("ShowActionHistoryBar").Value = Me.ShowActionHistoryBar
            EditItem.Properties("CaptionKey").Value = Me.CaptionKey

            Me.FillButtonsEditProperties(EditItem)
            ' A missing button is stored as an empty string and an assigned one as its control
            ' GUID.
            If Me.m_ButtonOK Is Nothing Then
                EditItem.Properties("ButtonOK").Value = ""
            Else
                EditItem.Properties("ButtonOK").Value = CType(m_ButtonOK, Control).GUID
            End If
            If Me.m_ButtonCancel Is Nothing Then
                EditItem.Properties("ButtonCancel").Value = ""
            Else
                EditItem.Properties("ButtonCancel").Value = CType(m_ButtonCancel, Control).GUID
            End If

            If Me.m_ButtonNone Is Nothing Then
                EditItem.Properties("ButtonNone").Value = ""
            Else
                EditItem.Properties("ButtonNone").Value = CType(m_ButtonNone, Control).GUID
            End If
            CType(EditItem, BW2Browser.Controls.Design.EditExtendedFormhostItem).SetBackEditItem(BusinessItem.m_BackGroundEditItem)
            ' Splitter options come from the layout feature flags, not the current ones. Each
            ' Minimize or Maximize bit becomes a Boolean.
            EditItem.Properties("AllowVerticalSplitterMinimize").Value = ((m_Layout_AllowedVerticalSplitterFeature And SplitterFeature.Minimize) = SplitterFeature.Minimize)
            EditItem.Properties("AllowHorizontalSplitterMinimize").Value = ((m_Layout_AllowedHorizontalSplitterFeature And SplitterFeature.Minimize) = SplitterFeature.Minimize)
            EditItem.Properties("AllowVerticalSplitterMaximize").Value = ((m_Layout_AllowedVerticalSplitterFeature And SplitterFeature.Maximize) = SplitterFeature.Maximize)
            EditItem.Properties("AllowHorizontalSplitterMaximize").Value = ((m_Layout_AllowedHorizontalSplitterFeature And SplitterFeature.Maximize) = SplitterFeature.Maximize)
        Else
            Dim Items As ListItems

            Dim c As Control
            Items = New ListItems(False)
            For Each de As System.Collections.Generic.KeyValuePair(Of String, Object) In Me.Container.Host.ControlNames
                If TypeOf de.Value Is Control Then
                    c = de.Value
                    ' Only controls with no parent, other than this host, can be chosen as the ID
                    ' source.
                    If c.Parent Is Nothing AndAlso c IsNot Me Then
                        Items.Add(c, c.Name)
                    End If
                End If
            Next

            EditItem.Properties("IDSource").ListItems = Items
            EditItem.Properties("IDSource").Value = Me.m_IDSourceControl
            EditItem.Properties("IDSourceType").Value = CInt(m_IDSourceType)
            EditItem.Properties("ShowToolBar").Value = Me.m_ShowOptionalToolBar
            EditItem.Properties("ShowStatusBar").Value = Me.m_ShowOptionalStatusBar
            EditItem.Properties("StaticItemGUID").Value = Me.m_StaticItemGUID

        End If
    End Sub

    ''' <summary>
    ''' Each button role lists every candidate button except the ones already chosen for the other
    ''' two roles, so one control cannot fill two roles.
    ''' </summary>
    Private Sub FillButtonsEditProperties(ByVal Edititem As BusinessItem)
        Edititem.Properties("ButtonOK").ListItems = GetButtonsListItems(Edititem, Me.m_ButtonCancel, Me.m_ButtonNone)
        Edititem.Properties("ButtonCancel").ListItems = GetButtonsListItems(Edititem, Me.m_ButtonOK, Me.m_ButtonNone)
        Edititem.Properties("ButtonNone").ListItems = GetButtonsListItems(Edititem, Me.m_ButtonOK, Me.m_ButtonCancel)
    End Sub
    ''' <summary>
    ''' Lists controls that implement IButton, are not one of the two excluded buttons, and are
    ''' Control instances. Each GUID is added once, even if m_ControlNames holds the same control
    ''' under several names.
    ''' </summary>
    Private Function GetButtonsListItems(ByVal EditItem As BusinessItem, ByVal Exclude1 As IButton, ByVal Exclude2 As IButton) As ListItems
        Dim Items As New ListItems(False)
        For Each de As System.Collections.Generic.KeyValuePair(Of String, Object) In m_ControlNames
            If TypeOf de.Value Is IButton AndAlso de.Value IsNot Exclude1 AndAlso de.Value IsNot Exclude2 AndAlso TypeOf de.Value Is Control AndAlso Not Items.KeyExists(CType(de.Value, Control).GUID) Then
                Items.Add(CType(de.Value, Control).GUID, CType(de.Value, Control).Name)
            End If
        Next
        Return Items
    End Function
End Class
End Namespace
#End If
