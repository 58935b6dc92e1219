' Color helpers that scale, lighten, re-alpha and mix System.Drawing colors. Darken, Brighten and
' Shine return the input color unchanged if building the new color throws. Blend instead clamps
' every channel to 0–255.
Imports System.Drawing
Imports System.Math

Namespace Forms
    Public Module ColorAndStyle

        Public Function Darken(ByVal Color As Color, ByVal Multiplicator As Single) As Color
            Try
                ' Each RGB channel is multiplied and capped at 255, and alpha is kept. For
                ' example, R=200 gives 100 with 0.5, and gives 300 capped to 255 with 1.5. A
                ' negative multiplicator yields a negative channel, so FromArgb throws and the
                ' original color comes back.
                Return color.FromArgb(Color.A, Min(255, CInt(Color.R * Multiplicator)), Min(255, CInt(Color.G * Multiplicator)), Min(255, CInt(Color.B * Multiplicator)))
            Catch
                Return Color
            End Try
        End Function

        Public Function Brighten(ByVal Color As Color, ByVal Multiplicator As Single) As Color
            Try
                ' Each channel moves toward 255 by the given fraction of its remaining gap. For
                ' R=100 and 0.5 this is 100 + CInt(77.5) = 178.
                Return color.FromArgb(Color.A, Min(255, Color.R + CInt((255 - Color.R) * Multiplicator)), Min(255, Color.G + CInt((255 - Color.G) * Multiplicator)), Min(255, Color.B + CInt((255 - Color.B) * Multiplicator)))
            Catch
                Return Color
            End Try
        End Function

        Public Function Shine(ByVal Color As Color, ByVal Alpha As Integer) As Color
            Try
                ' An alpha outside 0–255 makes FromArgb throw, and the color is returned as it
                ' was.
                Return color.FromArgb(Alpha, Color.R, Color.G, Color.B)
            Catch
                Return Color
            End Try
        End Function

#Region "Blending"
        ''' <summary>
        ''' Clamps a value to the byte range 0–255.
        ''' </summary>
        Private Function Trim(ByVal x As Integer) As Integer
            If x < 0 Then
                Return 0
            ElseIf x > 255 Then
                Return 255
            Else
                Return x
            End If
        End Function
        Private Function Blend(ByVal a As Integer, ByVal b As Integer, ByVal mix As Integer) As Integer
            mix = Trim(mix)
            ' Integer weighted average in which mix is a's weight out of 255. With a=255, b=0 and
            ' mix=128 this gives 32640 \ 255 = 128. A mix of 255 returns a, and a mix of 0 returns
            ' b.
            Return Trim(((a * mix) + ((255 - mix) * b)) \ 255)
        End Function
        Public Function Blend(ByVal Color1 As Color, ByVal Color2 As Color, ByVal Mix As Integer) As Color
            ' Alpha is blended too, not taken from either color.
            Return color.FromArgb(Blend(Color1.A, Color2.A, Mix), Blend(Color1.R, Color2.R, Mix), Blend(Color1.G, Color2.G, Mix), Blend(Color1.B, Color2.B, Mix))
        End Function


#End Region 'Blending

    End Module


End Namespace
