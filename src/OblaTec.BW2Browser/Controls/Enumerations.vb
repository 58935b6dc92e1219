Imports System.Runtime.CompilerServices

Namespace Controls

    ''' <summary>
    ''' Stored as Byte. Normal is 0, UpperCase 1, LowerCase 2.
    ''' </summary>
    Friend Enum Mode As Byte
        Normal
        UpperCase
        LowerCase
    End Enum

    ''' <summary>
    ''' Top is 0, so an unset position means top.
    ''' </summary>
    Public Enum ToolBarPosition
        ''' <summary>
        ''' Position "oben"
        ''' </summary>
        Top = 0
        ''' <summary>
        ''' Position "unten"
        ''' </summary>
        Bottom
        ''' <summary>
        ''' Position "links"
        ''' </summary>
        Left
        ''' <summary>
        ''' Position "rechts"
        ''' </summary>
        Right
    End Enum

    ''' <summary>
    ''' Ausrichtung der Gitterlinien einer ToolbarzZlle
    ''' </summary>
    Public Enum ToolBarCellStyle
        ''' <summary>
        ''' None is 0, the value of an unset field.
        ''' </summary>
        None
        ''' <summary>
        ''' Linie links
        ''' </summary>
        ToolbarGrip
        ''' <summary>
        ''' Linie Boden
        ''' </summary>
        Separator
    End Enum

    ''' <summary>
    ''' Rahmenanzeige
    ''' </summary>
    Public Enum ToolBarBorderStyle
        ''' <summary>
        ''' None is 0, the value of an unset field.
        ''' </summary>
        None
        ''' <summary>
        ''' Linun dem Boden
        ''' </summary>
        Separator
        ''' <summary>
        ''' Linie rundherum
        ''' </summary>
        Frame
    End Enum

End Namespace
