' Holds the colors and image names used to draw a pivot table, as public fields a renderer can
' read or replace. Fields without an initializer start as Color.Empty, and image names start
' empty.
Imports System.Drawing

Namespace Skin
Public Class PivotStyle

    Public FieldCollectionColor As Color
    Public FieldCollectionImage As String = ""
    '''<summary>
    ''' Color used to render DataFields in PivotTable.
    ''' </summary>
    Public DataFieldColor As Color = Color.FromArgb(220, 235, 255)
    Public DataFieldImage As String = ""
    ''' <summary>
    ''' Color used to render PivotGroup- and ValueItems in PivotTable.
    ''' </summary>
    Public ItemColor As Color = Color.Black
    Public DraggingItemColor As Color = Color.Red
    Public BorderLightColor As Color
    Public BorderDarkColor As Color

    Public DraggingFieldBackColor As Color

    Public DraggingFieldImage As String = ""
    Public BorderDraggingFieldLightColor As Color
    Public BorderDraggingFieldDarkColor As Color

    Public ControlBorderColor As Color

    Public HeaderBorderColor As Color

    ''' <summary>
    ''' Cell borders default to an opaque gray-green, and expanded borders to mid gray.
    ''' </summary>
    Public CellBorderColor As Color = Color.FromArgb(181, 185, 169)

    Public ExpandedBorderColor As Color = Color.FromArgb(128, 128, 128)

    ''' <summary>
    ''' A Byte, so the value lies between 0 and 255; 128 is the midpoint.
    ''' </summary>
    Public ColorMixingRatio As Byte = 128
    Public RowOutterBackColor As Color = System.Drawing.Color.Goldenrod
    Public RowInnerBackColor As Color = System.Drawing.Color.Khaki
    Public ColumnOutterBackColor As Color = System.Drawing.Color.Orange
    Public ColumnInnerBackColor As Color = System.Drawing.Color.LightGoldenrodYellow
End Class
End Namespace
