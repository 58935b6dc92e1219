Imports System.Drawing

Namespace Controls

    Partial Public Class Chart

        ''' <summary>
        ''' The width in pixels of Text drawn in Font, rounded up. Empty text is 0 wide.
        ''' </summary>
        Friend Function GetStringWidth(ByVal Text As String, ByVal Font As Font) As Integer
            If String.IsNullOrEmpty(Text) Then Return 0
            Using g As Graphics = Graphics.FromImage(New Bitmap(1, 1))
                Return CInt(Math.Ceiling(g.MeasureString(Text, Font).Width))
            End Using
        End Function

    End Class

End Namespace
