' Groups the default colors for drawing a Gantt chart and its printed header. Field initializers
' run in order, so LightColor and ShadowColor are darkened from the initial BackgroundColor and do
' not follow later changes to it.
Imports OblaTec.BW2Browser.Forms

Namespace Skin
    Public Class GanttStyle
        Public BorderColor As Color = Color.Black
        Public TaskColor As Color = Color.Blue
        Public CurrentDay As Color = Color.LightCoral
        Public WeekendColor As Color = Color.FromArgb(255, 212, 227, 247)
        Public HolidayColor As Color = Color.LightBlue
        Public SpecialColor As Color = Color.LightBlue
        Public DayColor As Color = Nothing
        Public BackgroundColor As Color = Color.FromArgb(255, 220, 235, 255)

        Public BorderHeaderPrinting As Color = Color.Black
        Public BackgroundHeaderPrinting As Color = Color.LightGray

        Public LightColor As Color = ColorAndStyle.Darken(BackgroundColor, 0.8F)
        Public ShadowColor As Color = ColorAndStyle.Darken(BackgroundColor, 0.65F)
        Public ShadowBaseColor As Color = Color.Empty
    End Class
End Namespace
