Imports System.Runtime.InteropServices

Namespace Forms

    ''' <summary>
    ''' The Win32 functions, messages and structures the forms use to draw their own frame and to
    ''' route mouse input.
    ''' </summary>
    Friend NotInheritable Class NativeMethods

        ''' <summary>
        ''' Private constructor: the class holds only Shared members and constants, so it is never
        ''' instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Win32 window message identifiers. MA_NOACTIVATE is not a message but a result for
        ''' WM_MOUSEACTIVATE that tells Windows not to activate the window on that click.
        ''' </summary>
        Public Const WM_ACTIVATE As Integer = &H6
        Public Const WM_CLOSE As Integer = &H10
        Public Const WM_SHOWWINDOW As Integer = &H18
        Public Const WM_MOUSEACTIVATE As Integer = &H21
        Public Const WM_NCLBUTTONDOWN As Integer = &HA1
        Public Const WM_LBUTTONDOWN As Integer = &H201
        Public Const MA_NOACTIVATE As Integer = 3

        Public Enum TernaryRasterOperations As Integer
            ''' <summary>
            ''' With SRCCOPY, BitBlt copies the source pixels unchanged onto the destination.
            ''' </summary>
            SRCCOPY = &HCC0020
        End Enum

        ''' <summary>
        ''' Sequential layout keeps the Win32 field order left, top, right, bottom as 32-bit
        ''' integers, so the structure can be passed ByRef to user32.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Public Structure RECT
            Public left As Integer
            Public top As Integer
            Public right As Integer
            Public bottom As Integer

            Public ReadOnly Property Rect As Rectangle
                Get
                    ' Edges become a size. Left 10 and right 50 give a width of 40. A RECT whose
                    ' right is left of its left yields a negative width.
                    Return New Rectangle(left, top, right - left, bottom - top)
                End Get
            End Property

            ''' <summary>
            ''' This is the inverse of Rect. Rectangle.Right is X + Width, so converting to RECT and
            ''' back returns the same rectangle.
            ''' </summary>
            Public Shared Function FromRectangle(ByVal r As Rectangle) As RECT
                Dim result As New RECT
                result.left = r.Left
                result.top = r.Top
                result.right = r.Right
                result.bottom = r.Bottom
                Return result
            End Function
        End Structure

        <StructLayout(LayoutKind.Sequential)>
        Public Structure POINT
            Public X As Integer
            Public Y As Integer
        End Structure

        <StructLayout(LayoutKind.Sequential)>
        Public Structure MINMAXINFO
            Public ptReserved As POINT
            Public ptMaxSize As POINT
            Public ptMaxPosition As POINT
            Public ptMinTrackSize As POINT
            Public ptMaxTrackSize As POINT
        End Structure

        <StructLayout(LayoutKind.Sequential)>
        Public Structure NCCALCSIZE_PARAMS
            Public rectProposed As RECT
            Public rectBeforeMove As RECT
            Public rectClientBeforeMove As RECT
            Public lpPos As IntPtr
        End Structure

        ''' <summary>
        ''' Returns the window's bounds in screen coordinates, frame included, and returns nonzero
        ''' on success.
        ''' </summary>
        <DllImport("user32.dll")>
        Public Shared Function GetWindowRect(ByVal hWnd As IntPtr, ByRef lpRect As RECT) As Integer
        End Function

        ''' <summary>
        ''' The DC covers the whole window including the non-client frame, and it must be given back
        ''' with ReleaseDC.
        ''' </summary>
        <DllImport("user32.dll")>
        Public Shared Function GetWindowDC(ByVal hWnd As IntPtr) As IntPtr
        End Function

        <DllImport("user32.dll")>
        Public Shared Function ReleaseDC(ByVal hWnd As IntPtr, ByVal hDC As IntPtr) As Integer
        End Function

        ''' <summary>
        ''' The memory DC and compatible bitmap allow drawing off screen before BitBlt. Both need
        ''' DeleteDC or DeleteObject.
        ''' </summary>
        <DllImport("gdi32.dll")>
        Public Shared Function CreateCompatibleDC(ByVal hdc As IntPtr) As IntPtr
        End Function

        <DllImport("gdi32.dll")>
        Public Shared Function CreateCompatibleBitmap(ByVal hdc As IntPtr, ByVal nWidth As Integer, ByVal nHeight As Integer) As IntPtr
        End Function

        ''' <summary>
        ''' Returns the object previously selected into the DC, which can be selected back before
        ''' the DC is deleted.
        ''' </summary>
        <DllImport("gdi32.dll")>
        Public Shared Function SelectObject(ByVal hdc As IntPtr, ByVal hgdiobj As IntPtr) As IntPtr
        End Function

        <DllImport("gdi32.dll")>
        Public Shared Function BitBlt(ByVal hdcDest As IntPtr, ByVal nXDest As Integer, ByVal nYDest As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hdcSrc As IntPtr, ByVal nXSrc As Integer, ByVal nYSrc As Integer, ByVal dwRop As TernaryRasterOperations) As Boolean
        End Function

        <DllImport("gdi32.dll")>
        Public Shared Function DeleteObject(ByVal hObject As IntPtr) As Boolean
        End Function

        <DllImport("gdi32.dll")>
        Public Shared Function DeleteDC(ByVal hdc As IntPtr) As Boolean
        End Function

        ''' <summary>
        ''' TRACKMOUSEEVENT is a class, so passing it ByVal marshals a pointer to its fields, as the
        ''' API expects.
        ''' </summary>
        <DllImport("user32.dll")>
        Public Shared Function TrackMouseEvent(ByVal lpEventTrack As TRACKMOUSEEVENT) As Boolean
        End Function

        <DllImport("user32.dll")>
        Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
        End Function

        <DllImport("user32.dll")>
        Public Shared Function GetSystemMenu(ByVal hWnd As IntPtr, ByVal bRevert As Integer) As IntPtr
        End Function

        <DllImport("user32.dll")>
        Public Shared Function TrackPopupMenu(ByVal hMenu As IntPtr, ByVal uFlags As Integer, ByVal x As Integer, ByVal y As Integer, ByVal nReserved As Integer, ByVal hWnd As IntPtr, ByRef prcRect As RECT) As IntPtr
        End Function

        Public Shared Function GetLoWord(ByVal value As IntPtr) As Integer
            ' Going through ToInt64 keeps this from overflowing on 64-bit, where lParam can exceed
            ' Int32. The mask gives a value from 0 to 65535.
            Return CInt(value.ToInt64() And &HFFFFL)
        End Function

        Public Shared Function GetHiWord(ByVal value As IntPtr) As Integer
            ' Bits above bit 31 are discarded by the mask, so only the second word of the low 32
            ' bits is returned.
            Return CInt((value.ToInt64() >> 16) And &HFFFFL)
        End Function

        Public Shared Function GetLoWord(ByVal value As Integer) As Integer
            Return value And &HFFFF
        End Function

        Public Shared Function GetHiWord(ByVal value As Integer) As Integer
            ' The shift is arithmetic, so a negative value drags sign bits down. The mask removes
            ' them, and &HFFFF0000 gives &HFFFF.
            Return (value >> 16) And &HFFFF
        End Function

        ''' <summary>
        ''' A word read as a signed 16-bit value, as mouse coordinates on a second screen left of
        ''' the first are negative.
        ''' </summary>
        Public Shared Function GetShort(ByVal word As Integer) As Integer
            ' Expects a word from 0 to 65535. For example, &HFFF6 (65526) is above &H7FFF, so
            ' 65536 is subtracted and the result is -10.
            Return CInt(CShort(If(word > &H7FFF, word - &H10000, word)))
        End Function

        Public Shared Function MakeLong(ByVal low As Integer, ByVal high As Integer) As Integer
            ' Low 10 and high 3 give &H3000A. A high word above &H7FFF lands in the sign bit,
            ' which makes the result negative.
            Return (high << 16) Or (low And &HFFFF)
        End Function

    End Class

    ''' <summary>
    ''' The flags of TRACKMOUSEEVENT.dwFlags.
    ''' </summary>
    <Flags()>
    Friend Enum TME As Integer
        ''' <summary>
        ''' HOVER requests WM_MOUSEHOVER and LEAVE requests WM_MOUSELEAVE. NONCLIENT asks for the
        ''' non-client versions of those messages.
        ''' </summary>
        TME_HOVER = &H1
        TME_LEAVE = &H2
        TME_NONCLIENT = &H10
    End Enum

    ''' <summary>
    ''' Which mouse events Windows reports to a window; a class, so it is passed by reference.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Friend Class TRACKMOUSEEVENT
        ''' <summary>
        ''' cbSize must equal the marshaled size of the structure, so it is computed from the layout
        ''' rather than hard-coded.
        ''' </summary>
        Public cbSize As Integer = Marshal.SizeOf(GetType(TRACKMOUSEEVENT))
        Public dwFlags As TME
        Public hwndTrack As IntPtr
        ''' <summary>
        ''' -1 is HOVER_DEFAULT, which makes Windows use the system hover time.
        ''' </summary>
        Public dwHoverTime As Integer = -1
    End Class

End Namespace
