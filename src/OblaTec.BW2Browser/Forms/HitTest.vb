Namespace Forms
    ''' <summary>
    ''' The parts of a window's non-client area, with the codes Windows uses for WM_NCHITTEST.
    ''' </summary>
    Public Enum HitTest As Integer
        Client = 1
        Caption = 2
        Sysmenu = 3
        Minimize = 8
        Maximize = 9
        Left = 10
        Right = 11
        Top = 12
        TopLeft = 13
        TopRight = 14
        Bottom = 15
        BottomLeft = 16
        BottomRight = 17
    End Enum
End Namespace
