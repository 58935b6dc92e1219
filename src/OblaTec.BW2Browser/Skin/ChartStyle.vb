' Groups the default colors for drawing chart axes, grid lines and cells, and for the chart and
' chart-area backgrounds.
Imports OblaTec.BW2Browser.Forms

Namespace Skin
    Public Class ChartStyle
        Public AxisLineColor As Color = Color.Black
        Public GridLine As Color = Color.DarkGray
        Public CellColor As Color = Color.Black

        Public BackgroundColor As Color = Color.FromArgb(160, 190, 186)

        Public BackgroundChartAreaColor As Color = Color.FromArgb(255, 220, 235, 255)
    End Class
End Namespace
