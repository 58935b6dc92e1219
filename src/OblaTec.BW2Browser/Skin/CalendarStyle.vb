' Groups the default border, background and text colors, background image name and alpha value for
' drawing a calendar.
Namespace Skin
    Public Class CalendarStyle
        Public BorderColor As Color = Color.Black
        Public BorderFillColor As Color = Color.White
        Public BackgroundColor As Color = Color.White
        Public BackgroundImage As String = ""
        Public TextColor As Color = Color.Black
        Public AlphaComponent As Integer = 255
    End Class
End Namespace
