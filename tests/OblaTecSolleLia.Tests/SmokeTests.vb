Public Class BinaryConverterTests
    <Fact>
    Public Sub RoundTrip()
        Dim b As Byte() = {1, 2, 255}
        Assert.Equal("0x0102FF", BinaryConverter.ByteArrayToText(b))
        Assert.Equal(b, BinaryConverter.TextToByteArray("0x0102FF"))
    End Sub
End Class
