' Replaces the standard Windows frame of a form with a skinned one: it intercepts window messages
' in WndProc and routes the non-client ones to handlers that size, hit-test and paint the border,
' title bar and four title bar buttons (cross, maximize, minimize, pin) through the shared skin.
' The client area is computed in NonClientAreaCalcSize, and the same pass positions the buttons.
' NonClientAreaHitTest turns pointer positions into hit-test codes, and the mouse handlers use
' those codes to track hover and pressed states. A button's action fires on button-up as a
' WM_SYSCOMMAND. An optional overlay form, InactiveFormEffect, is shown while the window is
' inactive and kept aligned on move and resize. Its opacity is read once per process.
Option Explicit On
Imports System.Runtime.InteropServices

Namespace Forms
Public Class WindowsForm

#Region "Declarations"

    ''' <summary>
    ''' Arguments for SetWindowPos, used by the TopMost setter and by Show when the form is shown
    ''' without activation.
    ''' </summary>
    Private Const HWND_NOTOPMOST As Integer = -2
    Private Const HWND_TOPMOST As Integer = -1
    Private Const SWP_NOACTIVATE As Integer = &H10
    Private Const SWP_NOMOVE As Integer = &H2
    Private Const SWP_NOSIZE As Integer = &H1
    Private Const SW_SHOWNOACTIVATE As Integer = 4

#Region "Enumerations"

    ''' <summary>
    ''' Flags for SetWindowPos. They are bit values and are combined with Or, as SetWindowStyleBit
    ''' does.
    ''' </summary>
    Public Enum SWP As Integer
        SWP_NOSIZE = &H1
        SWP_NOMOVE = &H2
        SWP_NOZORDER = &H4
        SWP_NOREDRAW = &H8
        SWP_NOACTIVATE = &H10
        SWP_FRAMECHANGED = &H20
        SWP_SHOWWINDOW = &H40
        SWP_HIDEWINDOW = &H80
        SWP_NOCOPYBITS = &H100
        SWP_NOOWNERZORDER = &H200
        SWP_NOSENDCHANGING = &H400
    End Enum

    ''' <summary>
    ''' Negative indices passed to GetWindowLong and SetWindowLong. SetWindowStyleBit only uses
    ''' GWL_STYLE.
    ''' </summary>
    Public Enum GWL As Integer
        GWL_WNDPROC = -4
        GWL_HINSTANCE = -6
        GWL_HWNDPARENT = -8
        GWL_ID = -12
        GWL_STYLE = -16
        GWL_EXSTYLE = -20
        GWL_USERDATA = -21
    End Enum

    ''' <summary>
    ''' Window style bits. Composite values are Or combinations of single bits: WS_CAPTION
    ''' &amp;HC00000 is WS_BORDER &amp;H800000 Or WS_DLGFRAME &amp;H400000.
    ''' </summary>
    Public Enum WS As Integer
        WS_BORDER = &H800000
        WS_CAPTION = &HC00000
        WS_CHILD = &H40000000
        WS_CLIPCHILDREN = &H2000000
        WS_CLIPSIBLINGS = &H4000000
        WS_DISABLED = &H8000000
        WS_DLGFRAME = &H400000
        WS_GROUP = &H20000
        WS_HSCROLL = &H100000
        WS_ICONIC = &H20000000
        WS_MAXIMIZE = &H1000000
        WS_MAXIMIZEBOX = &H10000
        WS_MINIMIZE = &H20000000
        WS_MINIMIZEBOX = &H20000
        WS_OVERLAPPED = &H0
        WS_OVERLAPPEDWINDOW = &HCF0000
        WS_POPUP = &H80000000I
        WS_POPUPWINDOW = &H80880000I
        WS_SIZEBOX = &H40000
        WS_SYSMENU = &H80000
        WS_TABSTOP = &H10000
        WS_THICKFRAME = &H40000
        WS_TILED = &H0
        WS_TILEDWINDOW = &HCF0000
        WS_VISIBLE = &H10000000
        WS_VSCROLL = &H200000
    End Enum

    ''' <summary>
    ''' Extended window style bits, kept alongside WS for use with GWL_EXSTYLE.
    ''' </summary>
    Public Enum WS_EX As Integer
        WS_EX_DLGMODALFRAME = &H1
        WS_EX_NOPARENTNOTIFY = &H4
        WS_EX_TOPMOST = &H8
        WS_EX_ACCEPTFILES = &H10
        WS_EX_TRANSPARENT = &H20
        WS_EX_MDICHILD = &H40
        WS_EX_TOOLWINDOW = &H80
        WS_EX_WINDOWEDGE = &H100
        WS_EX_CLIENTEDGE = &H200
        WS_EX_CONTEXTHELP = &H400
        WS_EX_RIGHT = &H1000
        WS_EX_LEFT = &H0
        WS_EX_RTLREADING = &H2000
        WS_EX_LTRREADING = &H0
        WS_EX_LEFTSCROLLBAR = &H4000
        WS_EX_RIGHTSCROLLBAR = &H0
        WS_EX_CONTROLPARENT = &H10000
        WS_EX_STATICEDGE = &H20000
        WS_EX_APPWINDOW = &H40000
        WS_EX_OVERLAPPEDWINDOW = &H300
        WS_EX_PALETTEWINDOW = &H188
    End Enum

#End Region

    ''' <summary>
    ''' Raised when a non-client left button goes down, when the window is deactivated, and on
    ''' WM_PARENTNOTIFY, so listeners can close popups.
    ''' </summary>
    Public Event HidePopUpForm(sender As Object, e As HidePopUpEvent)
    ''' <summary>
    ''' Carries whether the popup should be hidden unconditionally. It is True for button-down and
    ''' deactivation, and False for parent notification.
    ''' </summary>
    Public Class HidePopUpEvent
        Inherits System.EventArgs
        Private m_AlwaysHide As Boolean = False
        Public Sub New(ByVal alwaysHide As Boolean)
            m_AlwaysHide = alwaysHide
        End Sub
        Public ReadOnly Property AlwaysHide() As Boolean
            Get
                Return m_AlwaysHide
            End Get
        End Property
    End Class

    Protected Shared tsWindowsMessages As New TraceSwitch("BW2FormsWindowsMessages", "BW2FormsWindowsMessages")

#Region "Methods API"

    ''' <summary>
    ''' Win32 entry points used to show and position this window and to edit its style bits without
    ''' going through WinForms properties.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="ShowWindow")>
    Protected Shared Function ShowWindow(ByVal hWnd As IntPtr, ByVal flags As Integer) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="SetWindowPos")>
    Protected Shared Function SetWindowPos(ByVal hWnd As IntPtr, ByVal hWndInsertAfter As Integer, ByVal X As Integer,
                                           ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As Integer) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="SetWindowLong")>
    Protected Shared Function SetWindowLong(ByVal hwnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="GetWindowLong")>
    Protected Shared Function GetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As Integer) As Integer
    End Function

    <DllImport("user32", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function GetParent(ByVal hwnd As IntPtr) As IntPtr
    End Function

    <DllImport("user32", ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)>
    Public Shared Function SetParent(ByVal hwnd As IntPtr, ByVal hparent As IntPtr) As Integer
    End Function


    ''' <summary>
    ''' UxTheme entry points used only by the public DrawThemeBackground helper below.
    ''' </summary>
    <DllImport("UxTheme.dll", EntryPoint:="IsThemeActive")>
    Protected Shared Function IsThemeActive() As Boolean
    End Function

    <DllImport("UxTheme.dll", EntryPoint:="OpenThemeData")>
    Protected Shared Function OpenThemeData(ByVal hWnd As IntPtr, <MarshalAs(UnmanagedType.LPTStr)> classList As String) As IntPtr
    End Function

    <DllImport("UxTheme.dll", EntryPoint:="CloseThemeData")>
    Protected Shared Sub CloseThemeData(ByVal hTheme As IntPtr)
    End Sub

    <DllImport("UxTheme.dll", EntryPoint:="DrawThemeBackground")>
    Protected Shared Sub DrawThemeBackground(ByVal hTheme As IntPtr, ByVal hDC As IntPtr, ByVal partId As Integer, ByVal stateId As Integer, ByRef rect As RECT, ByRef clipRect As RECT)
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Sets or clears one style bit in the window's GWL_STYLE value, then forces the frame to be
    ''' recalculated.
    ''' </summary>
    Protected Sub SetWindowStyleBit(ByVal hWnd As IntPtr, ByVal eWStyle As WS, ByVal fFlag As Boolean)
        Dim nStyle As Integer = getWindowLong(hWnd, GWL.GWL_STYLE)
        If fFlag Then
            nStyle = nStyle Or eWStyle
        Else
            nStyle = nStyle And (Not eWStyle)
        End If
        ' The style is read, changed and written back as one value, so other bits keep their
        ' current state.
        setWindowLong(hWnd, GWL.GWL_STYLE, nStyle)

        Dim hParentShell As IntPtr = GetParent(hWnd)
        SetParent(hWnd, hParentShell)
        ' SWP_FRAMECHANGED makes the system send WM_NCCALCSIZE again, so WmNCCalcSize recomputes
        ' the skinned frame. NOZORDER, NOMOVE and NOSIZE keep position, size and z-order, which is
        ' why all the coordinates are zero.
        setWindowPos(hWnd, 0, 0, 0, 0, 0, SWP.SWP_FRAMECHANGED Or SWP.SWP_NOZORDER Or SWP.SWP_NOMOVE Or SWP.SWP_NOSIZE)
    End Sub

    ''' <summary>
    ''' m_TitleBarButtons must be filled here, before the handle exists, because sizing, hit-testing
    ''' and painting all iterate that list.
    ''' </summary>
    Public Sub New()
        m_Bounds = ClientRectangle
        CreateTitleBarButtons()
    End Sub

#End Region

#End Region

#Region "Properties"

    ''' <summary>
    ''' m_Activation decides whether Show activates the window. m_ActiveForm is set by WmNCActivate
    ''' and passed to every skin draw call, so the frame is painted in its active or inactive look.
    ''' </summary>
    Private m_Activation As Boolean = True
    Private m_ActiveForm As Boolean = True
    ''' <summary>
    ''' Set by NonClientMouseDown for hit codes that this class handles itself, then read and
    ''' cleared by WmNCLButtonDown to skip default processing for that one click.
    ''' </summary>
    Private m_Handle As Boolean = False
    Private m_TopMost As Boolean
    Private m_IsMainForm As Boolean = False

    ''' <summary>
    ''' Keeps its own flag and applies it directly with SetWindowPos. The pin button reads this flag
    ''' to keep its checked look, and WmSysCommand toggles it.
    ''' </summary>
    Public Property TopMost() As Boolean
        Get
            Return m_TopMost
        End Get
        Set(ByVal value As Boolean)
            ' Reading Me.Handle creates the window if it does not exist yet, so setting this
            ' before the form is shown still reaches the native window.
            m_TopMost = value
            If m_TopMost Then
                SetWindowPos(Me.Handle, HWND_TOPMOST, 0, 0, 0, 0, SWP_NOSIZE Or SWP_NOMOVE _
                            Or SWP_NOACTIVATE)
            Else
                SetWindowPos(Me.Handle, HWND_NOTOPMOST, 0, 0, 0, 0, SWP_NOSIZE Or SWP_NOMOVE _
                            Or SWP_NOACTIVATE)
            End If
        End Set
    End Property

    Public Property IsMainForm() As Boolean
        Get
            Return m_IsMainForm
        End Get
        Set(value As Boolean)
            m_IsMainForm = value
        End Set
    End Property

    ''' <summary>
    ''' Shows the form, optionally without taking focus.
    ''' </summary>
    Public Overloads Sub Show()
        ' With Activation False the window is shown through ShowWindow with SW_SHOWNOACTIVATE, so
        ' focus stays where it is, and the stored TopMost flag is applied again.
        If m_Activation = False Then
            ShowWindow(Me.Handle, SW_SHOWNOACTIVATE)
            If Me.TopMost Then
                SetWindowPos(Me.Handle, HWND_TOPMOST, 0, 0, 0, 0, SWP_NOSIZE Or SWP_NOMOVE _
                            Or SWP_NOACTIVATE)
            Else
                SetWindowPos(Me.Handle, HWND_NOTOPMOST, 0, 0, 0, 0, SWP_NOSIZE Or SWP_NOMOVE _
                            Or SWP_NOACTIVATE)
            End If
        Else
            MyBase.Show()
        End If
    End Sub

    ''' <summary>
    ''' Read by Show only. Changing it does not affect a window that is already visible.
    ''' </summary>
    Public Property Activation() As Boolean
        Get
            Return m_Activation
        End Get
        Set(ByVal value As Boolean)
            m_Activation = value
        End Set
    End Property

    ''' <summary>
    ''' Draws one part of the visual style class "Window" into the given Graphics, using its HDC.
    ''' WP_CLOSEBUTTON and the CBS_* states below are meant as partId and stateId.
    ''' </summary>
    Public Sub DrawThemeBackground(ByVal g As Graphics, ByVal partId As Integer,
                                   ByVal stateId As Integer, ByVal bounds As Rectangle)
        ' With On Error Resume Next, a failure in any step moves on to the next statement instead
        ' of throwing to the caller.
        On Error Resume Next
        Dim hTheme As System.IntPtr = OpenThemeData(Me.Handle, "Window")
        ' A zero handle means no theme data could be opened, for example when visual styles are
        ' off, so nothing is drawn.
        If hTheme.Equals(IntPtr.Zero) Then Return

        Dim rc As New RECT(bounds), rc2 As RECT = rc
        ' The HDC is held only for the native draw and is released right after it, before the
        ' Graphics object is used again.
        Dim hDC As IntPtr = g.GetHdc()

        DrawThemeBackground(hTheme, hDC, partId, stateId, rc, rc2)
        g.ReleaseHdc(hDC)

        CloseThemeData(hTheme)
    End Sub

    Protected Const WP_CLOSEBUTTON As Integer = 18
    Protected Const CBS_NORMAL As Integer = 1
    Protected Const CBS_HOT As Integer = 2
    Protected Const CBS_PUSHED As Integer = 3

#End Region

    ''' <summary>
    ''' Removes WS_DLGFRAME from the style before the window is created. Because WS_CAPTION is
    ''' WS_BORDER Or WS_DLGFRAME, only the thin border bit of the caption is left, and the skin
    ''' draws its own title bar.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams As System.Windows.Forms.CreateParams
        Get
            Dim cp As System.Windows.Forms.CreateParams = MyBase.CreateParams
            cp.Style = cp.Style And (Not WS.WS_DLGFRAME)
            Return cp
        End Get
    End Property

    ''' <summary>
    ''' Turns the proposed outer window rectangle into the client rectangle by removing the skin's
    ''' border and title bar height.
    ''' </summary>
    Private Sub NonClientAreaCalcSize(ByRef bounds As Rectangle)
        ' Buttons are positioned from the full outer rectangle before it is shrunk, and m_Bounds
        ' keeps that outer rectangle.
        RefreshTitleBarButtons(bounds)
        m_Bounds = bounds

        ' When maximized, only the title bar height is removed. Otherwise borders are removed as
        ' well. Example: with a window rectangle of 0,0,800,600, borders of 4 on each side and a
        ' title value of 30, the client is 4,34 with size 792x558. Maximized, it is 0,30 with size
        ' 800x570.
        If Me.WindowState = FormWindowState.Maximized Then
            bounds = New Rectangle(bounds.Left,
                                   bounds.Top + Me.Skin.FormSkin(m_IsMainForm, Me.WindowState),
                                   bounds.Width,
                                   bounds.Height - Me.Skin.FormSkin(m_IsMainForm, Me.WindowState))
        Else
            bounds = New Rectangle(bounds.Left + Me.Skin.FormSkin.Border.Left,
                                   bounds.Top + Me.Skin.FormSkin.Border.Top + Me.Skin.FormSkin(m_IsMainForm, Me.WindowState),
                                   bounds.Width - Me.Skin.FormSkin.Border.Horizontal,
                                   bounds.Height - Me.Skin.FormSkin.Border.Vertical - Me.Skin.FormSkin(m_IsMainForm, Me.WindowState))
        End If

        ' The overlay is given the size of the computed client area.
        SetSizeEffect(bounds.Width, bounds.Height)
    End Sub

    ''' <summary>
    ''' Maps a point relative to the window's outer top-left corner to a hit-test code. Checks run
    ''' in priority order: buttons, icon, sizing borders, title bar, and finally client.
    ''' </summary>
    Friend Function NonClientAreaHitTest(ByVal p As Point) As Integer
        ' Only buttons with a positive code take part. The first button in list order whose bounds
        ' contain the point wins.
        For Each tb As TitleBarButton In m_TitleBarButtons
            If tb.Visible Then
                If tb.Bounds.Contains(p) AndAlso tb.HitTestCode > 0 Then
                    Return tb.HitTestCode
                End If
            End If
        Next

        ' Tool windows never report the icon area. Other styles report it only when both TitleIcon
        ' and PictureKey are set, and PictureKey is Nothing unless a derived class overrides it.
        If FormBorderStyle <> System.Windows.Forms.FormBorderStyle.FixedToolWindow AndAlso FormBorderStyle <> System.Windows.Forms.FormBorderStyle.SizableToolWindow Then

            If TitleIcon IsNot Nothing AndAlso PictureKey IsNot Nothing Then
                If Me.Skin.FormSkin.IconArea.Contains(p) Then
                    Return HitTest.Sysmenu
                End If
            End If
        End If

        ' Only sizable styles report edges, so fixed frames cannot be resized by dragging.
        If FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable OrElse FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow Then
            ' left
            If p.X <= Me.Skin.FormSkin.Border.Left Then
                ' Corners take precedence within m_SizingCornerOffset pixels of the ends. Example:
                ' with height 600, on the left border, Y 10 gives TopLeft, Y 590 gives BottomLeft
                ' and Y 300 gives Left.
                If p.Y <= m_SizingCornerOffset Then
                    Return HitTest.TopLeft
                ElseIf p.Y >= Me.Height - m_SizingCornerOffset Then
                    Return HitTest.BottomLeft
                Else
                    Return HitTest.Left
                End If
            End If

            ' right
            If p.X >= Me.Width - Me.Skin.FormSkin.Border.Right Then
                ' The right border follows the same corner rule as the left, measured from
                ' Me.Width.
                If p.Y <= m_SizingCornerOffset Then
                    Return HitTest.TopRight
                ElseIf p.Y >= Me.Height - m_SizingCornerOffset Then
                    Return HitTest.BottomRight
                Else
                    Return HitTest.Right
                End If
            End If

            ' top
            If p.Y <= Me.Skin.FormSkin.Border.Top Then
                ' The top border is tested after left and right, so a point in a corner of both
                ' already returned from the side checks above.
                If p.X <= m_SizingCornerOffset Then
                    Return HitTest.TopLeft
                ElseIf p.X >= Me.Width - m_SizingCornerOffset Then
                    Return HitTest.TopRight
                Else
                    Return HitTest.Top
                End If
            End If

            ' bottom
            If p.Y >= Me.Height - Me.Skin.FormSkin.Border.Bottom Then
                ' The bottom border follows the same corner rule against Me.Width.
                If p.X <= m_SizingCornerOffset Then
                    Return HitTest.BottomLeft
                ElseIf p.X >= Me.Width - m_SizingCornerOffset Then
                    Return HitTest.BottomRight
                Else
                    Return HitTest.Bottom
                End If
            End If
        End If

        ' titlebar
        If p.Y > Me.Skin.FormSkin.Border.Top AndAlso p.Y <= Me.Skin.FormSkin(m_IsMainForm, Me.WindowState) AndAlso p.X < Me.Width - m_CountVisibleTitleBarButtons * 17 Then
            ' A caption result lets default processing drag the window. The rightmost
            ' m_CountVisibleTitleBarButtons times 17 pixels are excluded: with 3 visible buttons
            ' and width 800, only X below 749 counts as caption.
            Return HitTest.Caption
        End If

        ' Everything else, including the inside of the frame, is reported as client.
        Return HitTest.Client
    End Function

    ''' <summary>
    ''' Paints the whole skinned frame with double buffering. The current window image is copied
    ''' into a memory bitmap, the frame and buttons are drawn over it with the client area clipped
    ''' out, and the result is copied back.
    ''' </summary>
    Private Sub NonClientAreaPaint(ByVal hWnd As IntPtr, ByVal hRgn As IntPtr)
        Dim window As New NativeMethods.RECT()

        ' Works in window coordinates: bounds starts at 0,0 and has the outer window size taken
        ' from GetWindowRect.
        If NativeMethods.GetWindowRect(hWnd, window) = 0 Then
            Return
        End If

        Dim bounds As New Rectangle(0, 0, window.right - window.left, window.bottom - window.top)

        ' A zero-sized window would make a zero-sized bitmap, so painting is skipped.
        If bounds.Width = 0 OrElse bounds.Height = 0 Then
            Return
        End If

        ' Callers other than WM_NCPAINT pass 1 in place of a region handle, so the region is only
        ' read for real region handles.
        If hRgn <> New System.IntPtr(&H1) Then
            Dim updateRegion As Region = System.Drawing.Region.FromHrgn(hRgn)
        End If

        ' GetWindowDC covers the entire window, frame included. Each successful call is paired
        ' with ReleaseDC at the end of this method.
        Dim windowDc As IntPtr = NativeMethods.GetWindowDC(Me.Handle)

        If windowDc = System.IntPtr.Zero Then
            Return
        End If

        ' The memory DC and bitmap match the window DC's format and are freed in Finally, even if
        ' drawing throws.
        Dim memoryDc As IntPtr = NativeMethods.CreateCompatibleDC(windowDc)
        Dim bitmap As IntPtr = NativeMethods.CreateCompatibleBitmap(windowDc, bounds.Width, bounds.Height)

        Try
            NativeMethods.SelectObject(memoryDc, bitmap)
            ' Copying the current window into the buffer first keeps the client pixels intact
            ' where the clip leaves them untouched.
            NativeMethods.BitBlt(memoryDc, 0, 0, bounds.Width, bounds.Height, windowDc, 0, 0, NativeMethods.TernaryRasterOperations.SRCCOPY)

            If Me.Skin.FormSkin IsNot Nothing Then

                ' windows frame drawing
                Using memoryGraphics As Graphics = Graphics.FromHdc(memoryDc)
                    ' The clip is the window rectangle minus the client rectangle, computed the
                    ' same way as the non-maximized branch of NonClientAreaCalcSize. Skin drawing
                    ' therefore cannot overwrite client content.
                    Dim rect As Rectangle = bounds
                    Dim r As New Region(rect)

                    r.Exclude(New Rectangle(rect.Left + Me.Skin.FormSkin.Border.Left, rect.Top + Me.Skin.FormSkin.Border.Top + Me.Skin.FormSkin(m_IsMainForm, Me.WindowState), rect.Width - Me.Skin.FormSkin.Border.Horizontal, rect.Height - Me.Skin.FormSkin.Border.Vertical - Me.Skin.FormSkin(m_IsMainForm, Me.WindowState)))
                    memoryGraphics.Clip = (r)
                    r.Dispose()
                    ' When maximized, no border is drawn and the title bar starts at 0,0 with the
                    ' full width. Otherwise the border is drawn and the title bar sits inside it.
                    ' The main form uses its own title bar drawing.
                    If Me.WindowState = FormWindowState.Maximized Then
                        If m_IsMainForm Then
                            Me.Skin.FormSkin.DrawMainFormTitleBar(memoryGraphics, New Rectangle(0, 0, bounds.Width, Me.Skin.FormSkin(m_IsMainForm, Me.WindowState)), Me.Text, PictureKey, m_ActiveForm, Me.m_CountVisibleTitleBarButtons, Me.WindowState)
                        Else
                            Me.Skin.FormSkin.DrawTitleBar(memoryGraphics, New Rectangle(0, 0, bounds.Width, Me.Skin.FormSkin(m_IsMainForm, Me.WindowState)), Me.Text, PictureKey, m_ActiveForm, Me.m_CountVisibleTitleBarButtons, Me.WindowState)
                        End If

                    Else
                        Me.Skin.FormSkin.DrawBorder(memoryGraphics, bounds, m_ActiveForm)
                        If m_IsMainForm Then
                            Me.Skin.FormSkin.DrawMainFormTitleBar(memoryGraphics, New Rectangle(Me.Skin.FormSkin.Border.Left, Me.Skin.FormSkin.Border.Top, bounds.Width - Me.Skin.FormSkin.Border.Horizontal, Me.Skin.FormSkin(m_IsMainForm, Me.WindowState)), Me.Text, PictureKey, m_ActiveForm, Me.m_CountVisibleTitleBarButtons, Me.WindowState)
                        Else
                            Me.Skin.FormSkin.DrawTitleBar(memoryGraphics, New Rectangle(Me.Skin.FormSkin.Border.Left, Me.Skin.FormSkin.Border.Top, bounds.Width - Me.Skin.FormSkin.Border.Horizontal, Me.Skin.FormSkin(m_IsMainForm, Me.WindowState)), Me.Text, PictureKey, m_ActiveForm, Me.m_CountVisibleTitleBarButtons, Me.WindowState)
                        End If
                    End If

                    ' Buttons are drawn last, on top of the title bar, each at the bounds set by
                    ' RefreshTitleBarButtons.
                    For Each tb As TitleBarButton In m_TitleBarButtons
                        If tb.Visible Then
                            Me.Skin.FormSkin.DrawButton(memoryGraphics, tb.Bounds, tb.Key, tb.State, m_ActiveForm, Me.WindowState)
                        End If
                    Next

                End Using

            End If

            ' This single copy back to the window is what makes the update free of flicker.
            NativeMethods.BitBlt(windowDc, 0, 0, bounds.Width, bounds.Height, memoryDc, 0, 0, NativeMethods.TernaryRasterOperations.SRCCOPY)
        Catch ex As Exception
        Finally
            ' The DC and bitmap are deleted here whether drawing succeeded or not. The window DC
            ' is released after the Try block.
            NativeMethods.DeleteDC(memoryDc)
            NativeMethods.DeleteObject(bitmap)
        End Try

        NativeMethods.ReleaseDC(Me.Handle, windowDc)
    End Sub

    ''' <summary>
    ''' Updates button hover, pressed and checked states while the pointer moves over the frame, and
    ''' repaints any button that changed.
    ''' </summary>
    Private Sub NonClientMouseMove(ByVal mouseEventArgs As MouseEventArgs)
        For Each tb As TitleBarButton In m_TitleBarButtons
            Dim draw As Boolean = False

            ' The point is relative to the window, as produced by PointToWindow in WmNCMouseMove.
            If tb.Visible AndAlso tb.Bounds.Contains(mouseEventArgs.X, mouseEventArgs.Y) Then
                ' The mouse is over a button.
                If TopMost AndAlso tb.Key = TitleBarButtonKey.Pin Then
                    tb.State = tb.State Or TitleBarButtonState.Checked
                    draw = True
                End If
                ' While a button is held down, only that button regains its pressed and hover
                ' look, so sliding off and back onto it restores the pressed state.
                If m_PressedButton IsNot Nothing Then
                    If tb.Key = m_PressedButton.Key Then
                        tb.State = tb.State Or TitleBarButtonState.Pressed Or TitleBarButtonState.Hover
                        draw = True
                    End If
                Else
                    ' Hover is only added if missing, so repeated moves over the same button do
                    ' not repaint it each time.
                    If (tb.State And TitleBarButtonState.Hover) <> TitleBarButtonState.Hover Then
                        tb.State = tb.State Or TitleBarButtonState.Hover
                        draw = True
                    End If
                End If
                ' Hover and leave tracking starts only when something was drawn, so
                ' WM_NCMOUSELEAVE arrives later to clear the highlight.
                If draw Then
                    HookMouseEvent()
                End If
            ElseIf tb.Visible AndAlso (tb.State And Not TitleBarButtonState.Normal) <> CType(0, TitleBarButtonState) Then
                ' The mouse is not over a button.
                If TopMost AndAlso tb.Key = TitleBarButtonKey.Pin Then
                    ' When the pointer leaves a button, its state is reset. The pin keeps Checked
                    ' while TopMost is set, so it still looks pinned.
                    tb.State = TitleBarButtonState.Checked Or TitleBarButtonState.Normal

                    draw = True
                Else
                    tb.State = TitleBarButtonState.Normal
                    draw = True
                End If

                ' Clearing the flag lets HookMouseEvent start a new tracking request next time.
                m_TrakingMouse = False
            End If

            ' The whole frame is repainted, then the button is drawn again directly on the window
            ' DC.
            If draw Then
                NonClientAreaPaint(Me.Handle, New IntPtr(1))
                DrawTitleBarButton(tb)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Records which title bar button received a left press, and flags hit codes whose default
    ''' processing must be skipped.
    ''' </summary>
    Private Sub NonClientMouseDown(ByVal args As MouseEventArgs, ByVal hitTestCode As Integer)
        If args.Button = System.Windows.Forms.MouseButtons.Left Then
            For Each tb As TitleBarButton In m_TitleBarButtons
                If tb.Visible Then
                    Dim bounds As Rectangle = tb.Bounds

                    ' Only one button can be pressed at a time, and a button already marked
                    ' pressed is not pressed again. The loop stops at the first match.
                    If bounds.Contains(args.X, args.Y) AndAlso tb.HitTestCode > 0 AndAlso (tb.State And TitleBarButtonState.Pressed) <> TitleBarButtonState.Pressed Then
                        tb.State = tb.State Or TitleBarButtonState.Pressed

                        m_PressedButton = tb
                        DrawTitleBarButton(tb)
                        Exit For
                    End If
                End If
            Next

            ' Sysmenu, Minimize, Maximize and 20, the cross button's code, set m_Handle so
            ' WmNCLButtonDown skips DefWndProc. The action then happens on release in
            ' WmNCLMouseUp. The pin's code is not listed, so it still gets default processing.
            Select Case hitTestCode
                Case HitTest.Sysmenu
                    m_Handle = True
                Case HitTest.Minimize
                    m_Handle = True
                Case HitTest.Maximize
                    m_Handle = True
                Case 20
                    m_Handle = True
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Converts screen coordinates to coordinates relative to the outer window. Example: a form at
    ''' 100,50 and a cursor at 110,55 give 10,5.
    ''' </summary>
    Private Function PointToWindow(ByVal screenPoint As Point) As Point
        Return New Point(screenPoint.X - Me.Location.X, screenPoint.Y - Me.Location.Y)
    End Function

    ''' <summary>
    ''' Asks the system for hover and leave notifications in the non-client area. It does nothing
    ''' while a request is already active, as recorded in m_TrakingMouse.
    ''' </summary>
    Private Sub HookMouseEvent()
        If Not m_TrakingMouse Then
            m_TrakingMouse = True

            ' The structure is built once, for this handle, and reused for every later request.
            If m_TrackMouseEvent Is Nothing Then
                m_TrackMouseEvent = New TRACKMOUSEEVENT()
                m_TrackMouseEvent.dwFlags = TME.TME_HOVER Or TME.TME_LEAVE Or TME.TME_NONCLIENT
                m_TrackMouseEvent.hwndTrack = Me.Handle
            End If
            NativeMethods.TrackMouseEvent(m_TrackMouseEvent)
        End If
    End Sub

    ''' <summary>
    ''' m_Bounds holds the last outer rectangle seen by NonClientAreaCalcSize. m_SizingCornerOffset
    ''' is the corner zone size, in pixels, used by the hit test.
    ''' </summary>
    Protected m_Bounds As Rectangle
    Private m_SizingCornerOffset As Integer = 16
    ''' <summary>
    ''' Used by the caption hit test and passed to the skin when drawing the title bar. The shown
    ''' code never changes it from 0.
    ''' </summary>
    Protected m_CountVisibleTitleBarButtons As Integer = 0
    Private m_TitleBarButtons As New List(Of TitleBarButton)
    Protected m_CrossButton As TitleBarButton
    Protected m_MaximizeButton As TitleBarButton
    Protected m_MinimizeButton As TitleBarButton
    Protected m_PinButton As TitleBarButton
    ''' <summary>
    ''' Set by NonClientMouseDown and cleared by WmNCLMouseUp. While it is set, mouse moves
    ''' highlight only this button.
    ''' </summary>
    Private m_PressedButton As TitleBarButton = Nothing
    Private m_TrakingMouse As Boolean = False
    Private m_TrackMouseEvent As TRACKMOUSEEVENT
    ''' <summary>
    ''' Whether the overlay may be shown. WmClose and a hide in WmShowWindow clear it, and a show
    ''' sets it again.
    ''' </summary>
    Private m_CanShowEffect As Boolean = True
    Private m_CanGetFocus As Boolean = True
    ''' <summary>
    ''' The overlay instance while shown, Nothing otherwise. ShowEffect creates it only when this is
    ''' Nothing, so there is at most one.
    ''' </summary>
    Private m_InactiveEffect As InactiveFormEffect

    ''' <summary>
    ''' Creates the four buttons in list order: cross, maximize, minimize, pin. This order decides
    ''' which button wins in hit-testing and mouse-down when bounds overlap. Visibility and bounds
    ''' are set later.
    ''' </summary>
    Private Sub CreateTitleBarButtons()
        m_CrossButton = New TitleBarButton()
        m_CrossButton.Key = TitleBarButtonKey.Cross
        m_CrossButton.HitTestCode = 20
        m_TitleBarButtons.Add(m_CrossButton)

        m_MaximizeButton = New TitleBarButton()
        m_MaximizeButton.Key = TitleBarButtonKey.Maximize
        m_MaximizeButton.HitTestCode = HitTest.Maximize
        m_TitleBarButtons.Add(m_MaximizeButton)

        m_MinimizeButton = New TitleBarButton()
        m_MinimizeButton.Key = TitleBarButtonKey.Minimize
        m_MinimizeButton.HitTestCode = HitTest.Minimize
        m_TitleBarButtons.Add(m_MinimizeButton)

        m_PinButton = New TitleBarButton()
        m_PinButton.Key = TitleBarButtonKey.Pin
        ' Integer.MaxValue is used both as the pin's hit code and as the system command
        ' WmNCLMouseUp sends for it, which WmSysCommand recognises.
        m_PinButton.HitTestCode = Integer.MaxValue
        m_TitleBarButtons.Add(m_PinButton)
    End Sub

    ''' <summary>
    ''' Redraws a single button straight onto the window DC, without buffering, for fast state
    ''' changes.
    ''' </summary>
    Private Sub DrawTitleBarButton(ByVal titleBarButton As TitleBarButton)
        Dim windowDc As IntPtr = NativeMethods.GetWindowDC(Me.Handle)

        If windowDc = System.IntPtr.Zero Then
            Return
        End If

        ' The Graphics is disposed before the DC is released.
        Using g As Graphics = Graphics.FromHdc(windowDc)
            Me.Skin.FormSkin.DrawButton(g, titleBarButton.Bounds, titleBarButton.Key, titleBarButton.State, m_ActiveForm, Me.WindowState)
        End Using

        NativeMethods.ReleaseDC(Me.Handle, windowDc)
    End Sub

    ''' <summary>
    ''' Recomputes bounds for visible buttons from the outer window rectangle. Hidden buttons keep
    ''' their old bounds, but every check on bounds also tests Visible first.
    ''' </summary>
    Friend Sub RefreshTitleBarButtons(ByVal windowRect As Rectangle)
        ' Keys are treated as bit flags. Their Or over the visible buttons tells
        ' CalculateButtonPosition which buttons share the title bar, so each button is placed
        ' according to the others present.
        Dim testButtonToShow As TitleBarButtonKey = 0

        For Each titleBarButton As TitleBarButton In m_TitleBarButtons
            If titleBarButton.Visible Then
                testButtonToShow = testButtonToShow Or titleBarButton.Key
            End If
        Next

        ' The position comes from the skin for this key, the visible set and the window state. The
        ' size comes from the skin for the key.
        For Each titleBarButton As TitleBarButton In m_TitleBarButtons
            If titleBarButton.Visible Then
                titleBarButton.Bounds = New Rectangle(Me.Skin.FormSkin.CalculateButtonPosition(windowRect, titleBarButton.Key, testButtonToShow, Me.WindowState), Me.Skin.FormSkin.GetButtonSize(titleBarButton.Key))
            End If
        Next
    End Sub

    ''' <summary>
    ''' The overlay is enabled only when the shared opacity is above zero. It starts at -1, so the
    ''' overlay stays off until SetOpacityEffect reads a positive value.
    ''' </summary>
    Friend ReadOnly Property UseInactiveFormEffect() As Boolean
        Get
            If m_OpacityEffect > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Shared by all instances, so the setting is read only once per process.
    ''' </summary>
    Private Shared m_OpacityEffect As Double = -1

    Friend ReadOnly Property OpacityEffect() As Double
        Get
            Return m_OpacityEffect
        End Get
    End Property

    Friend Property CanShowEffect() As Boolean
        Get
            Return m_CanShowEffect
        End Get
        Set(ByVal value As Boolean)
            m_CanShowEffect = value
        End Set
    End Property

    ''' <summary>
    ''' Creates the overlay with the same location and size as this form and owned by it. Nothing
    ''' happens if the overlay is disabled, already exists, or m_CanShowEffect is False.
    ''' </summary>
    Friend Sub ShowEffect()
        If UseInactiveFormEffect AndAlso m_InactiveEffect Is Nothing AndAlso m_CanShowEffect Then
            m_InactiveEffect = New InactiveFormEffect(Me)
            m_InactiveEffect.Location = Me.Location
            m_InactiveEffect.Size = Me.Size
            m_InactiveEffect.CanGetFocus = m_CanGetFocus
            m_InactiveEffect.Owner = Me
            m_InactiveEffect.Show()
        End If
    End Sub

    ''' <summary>
    ''' Hides and disposes the overlay, so the next ShowEffect creates a new one.
    ''' </summary>
    Friend Sub HideEffect()
        If UseInactiveFormEffect AndAlso m_InactiveEffect IsNot Nothing Then
            m_InactiveEffect.Hide()
            m_InactiveEffect.Dispose()
            m_InactiveEffect = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Runs only while the value is still -1, so later calls keep the first value read.
    ''' </summary>
    Friend Sub SetOpacityEffect()
        If m_OpacityEffect = -1 Then
            Dim Value As Integer = CInt(Portal.CurrentInstance.RegistryEntryDecimal("0cf5942c-0b9e-4458-a4b3-d20826b2fe73"))

            ' The stored value is clamped to the range 0 to 100.
            If Value < 0 Then
                Value = 0
            ElseIf Value > 100 Then
                Value = 100
            End If

            ' VB's / is floating-point division, so 35 gives 0.35 and 150, clamped to 100, gives
            ' 1.0. A result of 0 leaves UseInactiveFormEffect False.
            m_OpacityEffect = CDbl(Value / 100)
        End If
    End Sub

    ''' <summary>
    ''' Keeps a visible overlay at the position reported by WM_MOVE.
    ''' </summary>
    Private Sub SetPositionEffect(ByVal xPos As Integer, ByVal yPos As Integer)
        If UseInactiveFormEffect AndAlso m_InactiveEffect IsNot Nothing Then
            m_InactiveEffect.Location = New Point(xPos, yPos)
        End If
    End Sub

    ''' <summary>
    ''' Keeps a visible overlay at the size computed in NonClientAreaCalcSize.
    ''' </summary>
    Private Sub SetSizeEffect(ByVal width As Integer, ByVal height As Integer)
        If UseInactiveFormEffect AndAlso m_InactiveEffect IsNot Nothing Then
            m_InactiveEffect.Size = New Size(width, height)
        End If
    End Sub

    ''' <summary>
    ''' Stores the flag for overlays created later and passes it to the current overlay, if any.
    ''' </summary>
    Private Sub CanGetFocus(ByVal value As Boolean)
        m_CanGetFocus = value
        If UseInactiveFormEffect AndAlso m_InactiveEffect IsNot Nothing Then
            m_InactiveEffect.CanGetFocus = value
        End If

    End Sub

    ''' <summary>
    ''' Alias of Icon, overridable. Together with PictureKey it enables the icon area in the hit
    ''' test.
    ''' </summary>
    Public Overridable Property TitleIcon() As Icon
        Get
            Return Me.Icon
        End Get
        Set(ByVal value As Icon)
            Me.Icon = value
        End Set
    End Property

    ''' <summary>
    ''' All skin drawing and metrics come from the shared BW2Skin instance unless a derived class
    ''' returns another skin.
    ''' </summary>
    Public Overridable ReadOnly Property Skin() As Global.OblaTec.BW2Browser.Skin.ISkin
        Get
            Return Global.OblaTec.BW2Browser.Skin.BW2Skin.Instance
        End Get
    End Property

    ''' <summary>
    ''' Nothing by default, which turns off the icon area hit test. It is also passed to the skin's
    ''' title bar drawing.
    ''' </summary>
    Protected Overridable ReadOnly Property PictureKey() As String
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The minimum track size enforced in WmGetMinMaxInfo. A dimension of 0 or less leaves the
    ''' system value unchanged.
    ''' </summary>
    Protected Overridable ReadOnly Property MinSizeHost() As Size
        Get
            Return New Size(100, 100)
        End Get
    End Property

    ''' <summary>
    ''' Receives Me.Location on each WM_MOVING. Here it ignores the value.
    ''' </summary>
    Protected Overridable WriteOnly Property UserPosHost() As Point
        Set(ByVal value As Point)
        End Set
    End Property

    ''' <summary>
    ''' Called after every non-client left button down. Empty here.
    ''' </summary>
    Protected Overridable Sub SetSelectedControl()
    End Sub

    ''' <summary>
    ''' Hides the menu held in Application.m_Menu, if there is one. Any exception while hiding is
    ''' ignored.
    ''' </summary>
    Private Sub HideMenu()
        Try
            If Application.m_Menu IsNot Nothing Then
                Application.m_Menu.Hide()
            End If
        Catch
        End Try

    End Sub

    Protected Sub OnHidePopUpForm(ByVal e As HidePopUpEvent)
        RaiseEvent HidePopUpForm(Me, e)
    End Sub

    ''' <summary>
    ''' When True, WndProc passes every message straight to the base class.
    ''' </summary>
    Protected m_disp As Boolean = False

    ''' <summary>
    ''' Routes messages to the custom frame handlers when a skin exists and the border style is not
    ''' None. All other messages go to the base procedure.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Messages arriving after disposal skip the skin code, which would otherwise use the
        ' handle and the skin.
        If m_disp OrElse Me.IsDisposed Then
            MyBase.WndProc(m)
            Return
        End If

        Try
            ' Any exception thrown by a handler is caught and discarded, so that message gets no
            ' further processing.
            If Me.Skin IsNot Nothing Then

                Select Case Me.FormBorderStyle

                    ' A borderless form has no frame to skin, so it gets plain default handling.
                    Case System.Windows.Forms.FormBorderStyle.None

                        MyBase.WndProc(m)

                    Case Else

                        Select Case m.Msg

                            Case &H83 ' WM_NCCALCSIZE
                                WmNCCalcSize(m)

                            Case &H84 ' WM_NCHITTEST
                                WmNCHitTest(m)

                            Case &H85 ' WM_NCPAINT
                                WmNCPaint(m)

                            Case &H86 ' WM_NCACTIVATE
                                WmNCActivate(m)

                            Case &HC ' WM_SETTEXT
                                WmSetText(m)

                            Case &HA0 ' WM_NCMOUSEMOVE
                                WmNCMouseMove(m)

                            Case &H2A2 ' WM_NCMOUSELEAVE
                                WmNCMouseLeave(m)

                            Case &HA2 ' WM_NCLBUTTONUP
                                WmNCLMouseUp(m)

                            Case &HA1 ' WM_NCLBUTTONDOWN
                                WmNCLButtonDown(m)

                            Case &HA3 ' WM_NCLBUTTONDBLCLK
                                WmNCLButtonDBLClk(m)

                            Case &HA5 ' WM_NCRBUTTONUP
                                WmNCRButtonUp(m)

                            Case &H3 ' WM_MOVE
                                WmMove(m)

                            Case &H216 ' WM_MOVING
                                WmMoving(m)

                            Case &H210 ' WM_PARENTNOTIFY
                                WmParentNotify(m)

                            Case &H112 ' WM_SYSCOMMAND
                                WmSysCommand(m)

                            Case &H24 ' WM_GETMINMAXINFO
                                WmGetMinMaxInfo(m)

                            Case &H6 ' WM_ACTIVATE
                                WmActivate(m)

                            Case &HA ' WM_ENABLE
                                WmEnable(m)

                            Case &H10 ' WM_CLOSE
                                WmClose(m)

                            Case &H18 ' WM_SHOWWINDOW
                                WmShowWindow(m)

                            Case Else
                                MyBase.WndProc(m)
                        End Select
                End Select
            Else
                MyBase.WndProc(m)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Handles WM_NCCALCSIZE by writing the skinned client rectangle back into lParam.
    ''' </summary>
    Private Sub WmNCCalcSize(ByRef msg As System.Windows.Forms.Message)
        ' A wParam of 0 means lParam points to a single RECT. A wParam of 1 means it points to
        ' NCCALCSIZE_PARAMS, whose proposed rectangle is replaced.
        If CType(msg.WParam, System.IntPtr).ToInt32() = 0 Then
            ' NCCALCSIZE_PARAMS will have its .rgrc[0] member set to the outer RECT
            Dim window As NativeMethods.RECT = CType(msg.GetLParam(GetType(NativeMethods.RECT)), NativeMethods.RECT)

            Dim bounds As Rectangle = window.Rect

            NonClientAreaCalcSize(bounds)

            window = NativeMethods.RECT.FromRectangle(bounds)

            Dim oldClientRectangle As Rectangle = Me.ClientRectangle

            ' The changed structure must be copied back to unmanaged memory, or the system never
            ' sees the new client area.
            Marshal.StructureToPtr(window, msg.LParam, False)
        ElseIf CType(msg.WParam, System.IntPtr).ToInt32() = 1 Then
            Dim sizeParams As NativeMethods.NCCALCSIZE_PARAMS = CType(msg.GetLParam(GetType(NativeMethods.NCCALCSIZE_PARAMS)), NativeMethods.NCCALCSIZE_PARAMS)

            Dim bounds As Rectangle = sizeParams.rectProposed.Rect

            NonClientAreaCalcSize(bounds)

            sizeParams.rectProposed = NativeMethods.RECT.FromRectangle(bounds)

            Marshal.StructureToPtr(sizeParams, msg.LParam, False)
        End If

        ' The CalcSize message sets the new size of the form.  We want the non-client area to draw (-> not the background) only paint the non client area
        ' by setting the result to zero, the whole surface of the window will paint (we don't need it - and choppy)
        msg.Result = System.IntPtr.Zero
    End Sub

    ''' <summary>
    ''' Answers WM_NCHITTEST with the code from NonClientAreaHitTest, in window-relative
    ''' coordinates.
    ''' </summary>
    Private Sub WmNCHitTest(ByRef msg As System.Windows.Forms.Message)
        ' lParam carries signed low-word x and high-word y screen coordinates.
        Dim screenPoint As New Point(NativeMethods.GetShort(NativeMethods.GetLoWord(msg.LParam)), NativeMethods.GetShort(NativeMethods.GetHiWord(msg.LParam)))
        Dim windowPoint As Point = PointToWindow(screenPoint)

        ' The code returned here comes back as wParam in the non-client mouse messages handled
        ' below.
        msg.Result = New System.IntPtr(NonClientAreaHitTest(windowPoint))
    End Sub

    ''' <summary>
    ''' Paints the skinned frame, passing wParam as the update region, and does not call the default
    ''' painter.
    ''' </summary>
    Private Sub WmNCPaint(ByRef msg As System.Windows.Forms.Message)
        NonClientAreaPaint(msg.HWnd, msg.WParam)

        ' The WM_NC_PAINT message is sent when screen updating for the non client area is required 
        ' returning 1 (to the WM_NC_PAINT message) causes the non client area to be drawn thus we can actually draw what we like
        msg.Result = New System.IntPtr(1)
    End Sub

    ''' <summary>
    ''' Records the active state used when drawing the frame, then repaints it.
    ''' </summary>
    Private Sub WmNCActivate(ByRef msg As System.Windows.Forms.Message)
        ' The WM_NC_ACTIVATE message is sent when the window is to be activated or deactivated
        ' This message precipitates a paint although we may not be actively responding too or requesting a paint
        ' this repaints the non client area with the updated active state (sometimes causing flicker, however)
        ' Therefore we do not call the default window proc on a non active paint
        If CInt(msg.WParam) = 0 Then
            m_ActiveForm = False
        Else
            m_ActiveForm = True
        End If

        ' A minimized window gets default processing. In any other state the frame is repainted by
        ' this class instead.
        If Me.WindowState = FormWindowState.Minimized Then
            DefWndProc(msg)
        Else
            NonClientAreaPaint(msg.HWnd, New System.IntPtr(1))

            ' returning true (as used here) makes the system change the active state of the window
            msg.Result = New System.IntPtr(1)
        End If
    End Sub

    ''' <summary>
    ''' Default processing runs first so the new text is stored before the caption is repainted with
    ''' it.
    ''' </summary>
    Private Sub WmSetText(ByRef msg As System.Windows.Forms.Message)
        ' The WM_SETTEXT message is sent when the text of the window is set - and of course we have to paint it
        ' To update we must render to a buffered graphics object, then blt it onto the window DC
        DefWndProc(msg)
        NonClientAreaPaint(msg.HWnd, New System.IntPtr(1))
    End Sub

    ''' <summary>
    ''' Turns WM_NCMOUSEMOVE into a window-relative MouseEventArgs for NonClientMouseMove.
    ''' </summary>
    Private Sub WmNCMouseMove(ByRef msg As System.Windows.Forms.Message)
        ' The WM_NC_MOUSEMOVE message is fired whenever the mouse is moved in the non client area & we wish to track this
        ' so that we can (e.g.) paint highlights in the non-client bars
        Dim screenPoint As New Point(NativeMethods.GetShort(NativeMethods.GetLoWord(msg.LParam)), NativeMethods.GetShort(NativeMethods.GetHiWord(msg.LParam)))
        Dim windowPoint As Point = PointToWindow(screenPoint)

        NonClientMouseMove(New MouseEventArgs(System.Windows.Forms.MouseButtons.None, 0, windowPoint.X, windowPoint.Y, 0))

        msg.Result = System.IntPtr.Zero
    End Sub

    ''' <summary>
    ''' Clears the highlights when the pointer leaves the frame. It does nothing unless
    ''' HookMouseEvent had started tracking.
    ''' </summary>
    Private Sub WmNCMouseLeave(ByRef msg As System.Windows.Forms.Message)
        ' The WM_NC_MOUSELEAVE message is fired when the mouse leaves the non client area
        ' We need to track this so that we can clear any highlights that are drawn in the non client area
        If Not m_TrakingMouse Then
            Return
        End If

        ' Any button carrying a state beyond Normal is reset and redrawn.
        For Each tb As TitleBarButton In m_TitleBarButtons

            If (tb.State And Not TitleBarButtonState.Normal) <> CType(0, TitleBarButtonState) Then
                tb.State = TitleBarButtonState.Normal
                ' The pin gets Checked back while TopMost is set, so it still looks pinned after
                ' the pointer leaves.
                If TopMost AndAlso tb.Key = TitleBarButtonKey.Pin Then
                    tb.State = tb.State Or TitleBarButtonState.Checked
                End If
                DrawTitleBarButton(tb)

                m_TrakingMouse = False
            End If
        Next

        ' After the buttons are reset, the whole frame is repainted once.
        NonClientAreaPaint(msg.HWnd, New System.IntPtr(1))
    End Sub

    ''' <summary>
    ''' Runs a title bar button's action when the left button is released over the same button that
    ''' was pressed.
    ''' </summary>
    Private Sub WmNCLMouseUp(ByRef msg As System.Windows.Forms.Message)
        ' The WM_NC_LBUTTON_UP message is fired when the left mouse button is released in the non client area

        ' Check a tracking button was indeed clicked on
        If m_PressedButton IsNot Nothing Then
            ' If the release happens outside the pressed button, the press is cancelled and no
            ' action runs.
            Dim bounds As Rectangle = m_PressedButton.Bounds

            If Not bounds.Contains(PointToWindow(New Point(NativeMethods.GetShort(NativeMethods.GetLoWord(msg.LParam)), NativeMethods.GetShort(NativeMethods.GetHiWord(msg.LParam))))) Then
                m_PressedButton = Nothing
            End If
        End If

        If m_PressedButton IsNot Nothing Then
            ' Was the mouse released over a title bar button?
            Select Case m_PressedButton.HitTestCode

                ' Code 20 belongs to the cross button. Its action is a WM_SYSCOMMAND (&H112) with
                ' a fixed command value.
                Case 20
                    NativeMethods.SendMessage(Me.Handle, &H112, CType(61536, IntPtr), IntPtr.Zero)

                ' Maximize toggles between maximize and restore. The button key is switched before
                ' the command, so the next paint shows the icon for the new state.
                Case HitTest.Maximize
                    Dim wParam As Integer

                    If Me.WindowState = FormWindowState.Maximized Then
                        m_MaximizeButton.Key = TitleBarButtonKey.Maximize
                        wParam = SC.SC_RESTORE
                    Else
                        m_MaximizeButton.Key = TitleBarButtonKey.Cascade
                        wParam = SC.SC_MAXIMIZE
                    End If

                    NativeMethods.SendMessage(Me.Handle, &H112, CType(wParam, IntPtr), IntPtr.Zero)

                Case HitTest.Minimize
                    NativeMethods.SendMessage(Me.Handle, &H112, CType(61472, IntPtr), IntPtr.Zero)

                ' The pin sends Integer.MaxValue as its system command, which WmSysCommand turns
                ' into a TopMost toggle.
                Case Integer.MaxValue
                    NativeMethods.SendMessage(Me.Handle, &H112, CType(Integer.MaxValue, IntPtr), IntPtr.Zero)

            End Select

            ' The press is cleared after handling, so a later release without a new press does
            ' nothing.
            m_PressedButton = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Handles a left press on the frame. It closes popups and the menu, marks the pressed button,
    ''' and lets default processing run only for hit codes this class does not handle itself.
    ''' </summary>
    Private Sub WmNCLButtonDown(ByRef msg As System.Windows.Forms.Message)
        ' The WM_NC_LBUTTON_DOWN message is fired when the left mouse button is pressed in the non client area
        Dim screenPoint As New Point(NativeMethods.GetShort(NativeMethods.GetLoWord(msg.LParam)), NativeMethods.GetShort(NativeMethods.GetHiWord(msg.LParam)))
        Dim windowPoint As Point = PointToWindow(screenPoint)

        ' AlwaysHide is True here, so popups close whenever the frame is clicked.
        OnHidePopUpForm(New HidePopUpEvent(True))

        Me.HideMenu()

        ' wParam carries the hit code that WM_NCHITTEST returned, and NonClientMouseDown uses it
        ' to decide m_Handle.
        NonClientMouseDown(New MouseEventArgs(MouseButtons.Left, 1, windowPoint.X, windowPoint.Y, 0), msg.WParam.ToInt32())

        ' Skipping DefWndProc for the handled buttons stops the system's own button handling.
        ' Caption and border presses still reach it, so drag and resize keep working.
        If Not m_Handle Then
            DefWndProc(msg)
        End If

        SetSelectedControl()

        ' Reset after each press so the next message starts clean.
        m_Handle = False


        msg.Result = New System.IntPtr(1)

    End Sub

    ''' <summary>
    ''' Handles a double-click on the frame. It lets the base procedure act, then keeps the maximize
    ''' button icon in step with the real window state.
    ''' </summary>
    Private Sub WmNCLButtonDBLClk(ByRef msg As System.Windows.Forms.Message)
        ' Fixed dialogs ignore double-clicks completely.
        If Not Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog Then
            ' The key is flipped first, expecting the double-click to maximize or restore.
            If m_MaximizeButton.Key = TitleBarButtonKey.Maximize Then
                m_MaximizeButton.Key = TitleBarButtonKey.Cascade
            Else
                m_MaximizeButton.Key = TitleBarButtonKey.Maximize
            End If
            MyBase.WndProc(msg)
            ' If the state did not change as expected, the key is set from the real state and the
            ' frame is repainted. Example: a double-click that leaves the window normal flips the
            ' key to Cascade, then resets it to Maximize.
            If (Me.WindowState = FormWindowState.Maximized) <> (m_MaximizeButton.Key = TitleBarButtonKey.Cascade) Then
                m_MaximizeButton.Key = If(Me.WindowState = FormWindowState.Maximized, TitleBarButtonKey.Cascade, TitleBarButtonKey.Maximize)
                NonClientAreaPaint(Me.Handle, New IntPtr(1))
            End If
        End If

    End Sub

    ''' <summary>
    ''' On a right-button release over the caption or icon, shows the system menu at the pointer and
    ''' runs the chosen command.
    ''' </summary>
    Private Sub WmNCRButtonUp(ByRef msg As System.Windows.Forms.Message)
        Select Case msg.WParam.ToInt32()
            Case HitTest.Caption, HitTest.Sysmenu

                ' The point is converted to window coordinates and back to screen coordinates by
                ' adding Bounds. Example: a form at 200,100 and a click at 260,115 give 60,15, and
                ' the menu opens at 260,115.
                Dim pt As Point = PointToWindow(New Point(NativeMethods.GetShort(NativeMethods.GetLoWord(msg.LParam)), NativeMethods.GetShort(NativeMethods.GetHiWord(msg.LParam))))
                Dim x As Integer = pt.X
                Dim y As Integer = pt.Y


                ' Flag &H100 makes TrackPopupMenu return the chosen command instead of posting it,
                ' so it can be sent as WM_SYSCOMMAND below.
                Dim result As IntPtr = NativeMethods.TrackPopupMenu(NativeMethods.GetSystemMenu(Me.Handle, 0), &H100, Me.Bounds.X + x, Me.Bounds.Y + y, 0, Me.Handle,
                                                                    New NativeMethods.RECT())

                NativeMethods.SendMessage(Me.Handle, &H112, result, IntPtr.Zero)

        End Select
    End Sub


    ''' <summary>
    ''' Moves the overlay to the position carried by WM_MOVE before default processing.
    ''' </summary>
    Private Sub WmMove(ByRef msg As System.Windows.Forms.Message)

        ' GetShort keeps the sign of each 16-bit word, so positions on monitors left of or above
        ' the primary one stay negative.
        Dim xPos As Integer = NativeMethods.GetShort(NativeMethods.GetLoWord(msg.LParam)) ' LOWORD(msg.LParam)
        Dim yPos As Integer = NativeMethods.GetShort(NativeMethods.GetHiWord(msg.LParam)) ' HIWORD(msg.LParam)

        SetPositionEffect(xPos, yPos)

        MyBase.WndProc(msg)
    End Sub


    ''' <summary>
    ''' Reports the current location to UserPosHost while the window is being dragged.
    ''' </summary>
    Private Sub WmMoving(ByRef msg As System.Windows.Forms.Message)
        UserPosHost = Me.Location
        MyBase.WndProc(msg)
    End Sub

    ''' <summary>
    ''' Closes the menu and raises HidePopUpForm with AlwaysHide False, then passes the message on.
    ''' </summary>
    Private Sub WmParentNotify(ByRef msg As System.Windows.Forms.Message)
        ' occured each time mainform is pressed

        Me.HideMenu()

        OnHidePopUpForm(New HidePopUpEvent(False))

        ' to detect action on the events leading to a Main WebBrowser, for instance, here the user clicks on maximize/minimize buttons

        MyBase.WndProc(msg)
    End Sub

    ''' <summary>
    ''' Intercepts the pin's custom command. Every command, the pin's included, is then passed to
    ''' the base procedure.
    ''' </summary>
    Private Sub WmSysCommand(ByVal msg As System.Windows.Forms.Message)
        ' The mask clears only the sign bit. Integer.MaxValue stays Integer.MaxValue and selects
        ' the pin branch, while ordinary command values are unchanged and fall through.
        Select Case Integer.MaxValue And CType(msg.WParam, Integer)
            Case Integer.MaxValue
                ' On pin/unpin click
                If (m_PinButton.State And TitleBarButtonState.Checked) = TitleBarButtonState.Checked Then
                    m_PinButton.State = m_PinButton.State And Not TitleBarButtonState.Checked
                Else
                    m_PinButton.State = m_PinButton.State Or TitleBarButtonState.Checked
                End If
                ' Checked is flipped and Pressed cleared, so the pin looks released with its new
                ' pinned state.
                m_PinButton.State = m_PinButton.State And Not TitleBarButtonState.Pressed
                DrawTitleBarButton(m_PinButton)

                ' TopMost is toggled through the property, so SetWindowPos applies it at once.
                If TopMost Then
                    TopMost = False
                Else
                    TopMost = True
                End If
        End Select

        MyBase.WndProc(msg)
    End Sub

    ''' <summary>
    ''' Adjusts the minimum track size and the maximized position and size. The base procedure is
    ''' not called.
    ''' </summary>
    Private Sub WmGetMinMaxInfo(ByRef msg As System.Windows.Forms.Message)
        ' Retrieve the MINMAXINFO extended structure from the LParam
        Dim minMaxInfo As NativeMethods.MINMAXINFO = CType(Marshal.PtrToStructure(msg.LParam, GetType(NativeMethods.MINMAXINFO)), NativeMethods.MINMAXINFO)
        Dim bChange As Boolean = False

        ' Set to maximum the minimum dimension set for the window (using a derived window control)
        If Me.MinSizeHost.Width > 0 Then
            ' The system minimum is replaced by MinSizeHost only when they differ, and only for
            ' dimensions above 0.
            If minMaxInfo.ptMinTrackSize.X <> Me.MinSizeHost.Width Then
                minMaxInfo.ptMinTrackSize.X = Me.MinSizeHost.Width
                bChange = True
            End If
        End If

        If Me.MinSizeHost.Height > 0 Then
            If minMaxInfo.ptMinTrackSize.Y <> Me.MinSizeHost.Height Then
                minMaxInfo.ptMinTrackSize.Y = Me.MinSizeHost.Height
                bChange = True
            End If
        End If

        ' Set the maximized position to the working area of this screen (instead of the screen itself)
        Dim workingArea As Rectangle = System.Windows.Forms.Screen.GetWorkingArea(Me)

        ' A nonzero maximized position is moved to 0, and the maximized size is set to the working
        ' area of the form's screen, so a maximized window does not cover the taskbar.
        If minMaxInfo.ptMaxPosition.X <> 0 Then ' Left
            minMaxInfo.ptMaxPosition.X = 0
            minMaxInfo.ptMaxSize.X = workingArea.Width
            bChange = True
        End If

        If minMaxInfo.ptMaxPosition.Y <> 0 Then ' Top
            minMaxInfo.ptMaxPosition.Y = 0
            minMaxInfo.ptMaxSize.Y = workingArea.Height
            bChange = True
        End If

        ' lParam is written back and Result set only when something changed. Otherwise the message
        ' is left as it came in.
        If bChange Then
            ' The WM_GETMINMAXINFO message is sent whenever the size of the window is going to change
            ' Essentially the application is asked if it wants to change any of the minmax data and then w32 acts upon the result
            ' In short the new minmaxinfo must be placed into the lParam.
            Marshal.StructureToPtr(minMaxInfo, msg.LParam, False)

            msg.Result = System.IntPtr.Zero
        End If
    End Sub

    ''' <summary>
    ''' Closes popups on deactivation and shows or hides the overlay according to the activation
    ''' state.
    ''' </summary>
    Private Sub WmActivate(ByRef msg As System.Windows.Forms.Message)
        Dim low As Long = NativeMethods.GetLoWord(msg.WParam)
        Dim hi As Long = NativeMethods.GetHiWord(msg.WParam)

        ' A low word of 0 means the window is being deactivated.
        If low = 0 Then
            ' desactivate
            HideMenu()
            OnHidePopUpForm(New HidePopUpEvent(True))
        End If

        ' The overlay is shown only when the window is deactivated and the high word is 0. Any
        ' activation, or a nonzero high word, hides it.
        If low = 0 AndAlso hi = 0 Then ' perform active
            Me.ShowEffect()
        Else
            Me.HideEffect()
        End If
        MyBase.WndProc(msg)
    End Sub

    ''' <summary>
    ''' Passes the enabled state to the overlay so a disabled window's overlay cannot take focus.
    ''' </summary>
    Private Sub WmEnable(ByRef msg As System.Windows.Forms.Message)
        If CInt(msg.WParam) = 0 Then
            ' The WM_ENABLE message is sent when the window is being disabled
            Me.CanGetFocus(False)
        Else
            ' The WM_ENABLE message is sent when the window is being enabled
            Me.CanGetFocus(True)
        End If
        MyBase.WndProc(msg)
    End Sub

    ''' <summary>
    ''' Stops further overlays from appearing while the window closes.
    ''' </summary>
    Private Sub WmClose(ByRef msg As System.Windows.Forms.Message)
        m_CanShowEffect = False
        MyBase.WndProc(msg)
    End Sub

    ''' <summary>
    ''' A wParam of 0 means the window is being hidden: the overlay is disabled and removed.
    ''' Otherwise the overlay is allowed again.
    ''' </summary>
    Private Sub WmShowWindow(ByRef msg As System.Windows.Forms.Message)
        If CInt(msg.WParam) = 0 Then
            m_CanShowEffect = False
            Me.HideEffect()
        Else
            m_CanShowEffect = True
        End If

        MyBase.WndProc(msg)
    End Sub

    ''' <summary>
    ''' When the form is a BW2Form, it is brought to the front once it is first shown.
    ''' </summary>
    Private Sub WindowsForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If TypeOf sender Is BW2Form Then
            BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' Struct rectangle
    ''' </summary>
    <StructLayoutAttribute(LayoutKind.Explicit)>
    Protected Structure RECT
        ''' <summary>
        ''' The explicit offsets give four consecutive 32-bit fields, matching the native RECT that
        ''' DrawThemeBackground expects.
        ''' </summary>
        <FieldOffsetAttribute(0)>
        Public Left As Integer
        <FieldOffsetAttribute(4)>
        Public Top As Integer
        <FieldOffsetAttribute(8)>
        Public Right As Integer
        <FieldOffsetAttribute(12)>
        Public Bottom As Integer

        ''' <summary>
        ''' Stores Right and Bottom as edges, not width and height: Rectangle 10,20 with size 30x40
        ''' gives Right 40 and Bottom 60.
        ''' </summary>
        Public Sub New(ByVal bounds As Rectangle)
            Left = bounds.Left
            Top = bounds.Top
            Right = bounds.Right
            Bottom = bounds.Bottom
        End Sub
    End Structure
End Class
End Namespace
