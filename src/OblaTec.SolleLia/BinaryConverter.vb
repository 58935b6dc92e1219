Namespace Global.OblaTec.BW2Global
''' <summary>
''' Binary values as text in the form of a SQL binary literal: "0x" followed by two hex digits a
''' byte, and "NULL" for no value.
''' </summary>
Public NotInheritable Class BinaryConverter

    Private Sub New()
    End Sub

    Public Shared Function ByteArrayToText(ByVal b As Byte()) As String
        If b Is Nothing Then Return "NULL"
        Dim sb As New Text.StringBuilder(2 + b.Length * 2)
        sb.Append("0x")
        For Each x As Byte In b
            sb.Append(x.ToString("X2"))
        Next
        Return sb.ToString()
    End Function

    Public Shared Function TextToByteArray(ByVal s As String) As Byte()
        If s Is Nothing OrElse s = "NULL" Then Return Nothing
        If s.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then s = s.Substring(2)
        Dim b As Byte() = New Byte(s.Length \ 2 - 1) {}
        For i As Integer = 0 To b.Length - 1
            b(i) = Convert.ToByte(s.Substring(i * 2, 2), 16)
        Next
        Return b
    End Function
End Class
End Namespace
