' Carries the horizontal and vertical alignment of a picture and an optional requested size. The
' size stays an empty 0 by 0 Size unless the three-argument constructor supplies it.
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Skin

Namespace Skin
Public Class IconInfo
    Public RequestedSize As New Size
    Public PicAlignmentHorizontal As IconAlignment = IconAlignment.Left
    Public PicAlignmentVertical As IconAlignment = IconAlignment.Center

    Public Sub New(ByVal picAlignmentH As IconAlignment, ByVal picAlignmentV As IconAlignment)
        PicAlignmentHorizontal = picAlignmentH
        PicAlignmentVertical = picAlignmentV
    End Sub
    Public Sub New(ByVal picAlignmentH As IconAlignment, ByVal picAlignmentV As IconAlignment, ByVal requestedSzie As Size)
        Me.New(picAlignmentH, picAlignmentV)
        RequestedSize = requestedSzie
    End Sub
End Class
End Namespace 'OblaTec.BW2Browser.Skin
