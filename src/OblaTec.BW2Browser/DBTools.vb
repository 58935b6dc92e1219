Imports System.Globalization

''' <summary>
''' Helpers for reading SQL Server figures.
''' </summary>
Public NotInheritable Class DBTools

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Converts a size as sp_spaceused prints it ("1234 KB", "12.50 MB", "1.2 GB", "3 TB") to
    ''' kilobytes. A number without unit counts as kilobytes. Empty text is 0. The decimal point
    ''' is always '.', as SQL Server writes it.
    ''' </summary>
    Public Shared Function ConvertSpaceUsedToKb(ByVal spaceUsed As String) As Double
        If String.IsNullOrWhiteSpace(spaceUsed) Then Return 0
        Dim text As String = spaceUsed.Trim()
        Dim factor As Double = 1
        Dim upper As String = text.ToUpperInvariant()
        If upper.EndsWith("KB") Then
            factor = 1
        ElseIf upper.EndsWith("MB") Then
            factor = 1024
        ElseIf upper.EndsWith("GB") Then
            factor = 1024 * 1024
        ElseIf upper.EndsWith("TB") Then
            factor = 1024.0 * 1024 * 1024
        ElseIf upper.EndsWith("B") Then
            factor = 1 / 1024
        End If
        Dim number As String = text.TrimEnd("K"c, "M"c, "G"c, "T"c, "B"c, "k"c, "m"c, "g"c, "t"c, "b"c).Trim()
        Dim value As Double
        If Not Double.TryParse(number, NumberStyles.Float, CultureInfo.InvariantCulture, value) Then
            Throw New FormatException("Not a size: " & spaceUsed)
        End If
        Return value * factor
    End Function

End Class
