Public Class DrawingTests

    ''' <summary>
    ''' A drawing in direct mode paints on the caller's Graphics: starting a second session on it
    ''' leaves that Graphics to the caller, who can still draw on it.
    ''' </summary>
    <Fact>
    Public Sub ADirectModeSessionLeavesTheCallersGraphicsUsable()
        Using bmp As New Bitmap(100, 50), g As Graphics = Graphics.FromImage(bmp)
            Dim d As New Forms.Drawing(Color.White) With {.UseMemBitmap = False}
            d.StartSession(g, New Point(0, 0), New Size(100, 50))
            d.EndSession()
            d.StartSession(g, New Point(0, 0), New Size(100, 50))
            d.EndSession()
            g.FillRectangle(Brushes.Black, 0, 0, 10, 10)
            Assert.Equal(Color.Black.ToArgb(), bmp.GetPixel(5, 5).ToArgb())
        End Using
    End Sub
End Class
