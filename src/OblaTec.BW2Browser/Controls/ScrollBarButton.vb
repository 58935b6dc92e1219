Namespace Controls
    ''' <summary>
    ''' The part of a scroll bar under the mouse; 0 is none of them.
    ''' </summary>
    Public Enum ScrollBarButton As Integer
        Up = 1
        Down = 2
        Mover = 3
        PageUp = 4
        PageDown = 5
    End Enum
End Namespace
