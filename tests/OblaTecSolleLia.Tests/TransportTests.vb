Imports OblaTec.BW2Global.Transport

Public Class TransportTests

    <Fact>
    Public Sub ParameterDictionaryRoundTrips()
        Dim id = Guid.NewGuid()
        Dim params As New Hashtable From {
            {"name", "Müller"}, {"id", id}, {"blob", New Byte() {1, 2, 3}},
            {"stream", New MemoryStream(New Byte() {9, 8})}, {"count", 17}}
        ' The strings, Guid, byte array and stream come back typed, the stream as a byte array,
        ' while the Integer 17 comes back as "17".
        Dim data = Converter.ToArray(params)
        ' FromReader fills the Hashtable it is given, here an empty one.
        Dim back = Converter.FromReader(New BinaryReader(New MemoryStream(data)), New Hashtable)
        Assert.Equal(5, back.Count)
        Assert.Equal("Müller", back("name"))
        Assert.Equal(id, back("id"))
        Assert.Equal(New Byte() {1, 2, 3}, back("blob"))
        Assert.Equal(New Byte() {9, 8}, back("stream"))
        ' other types travel as their text
        Assert.Equal("17", back("count"))
    End Sub

    <Fact>
    Public Sub UnknownTypesAndBadLengthsAreRefused()
        Dim ms As New MemoryStream
        Dim bw As New BinaryWriter(ms)
        bw.Write(CByte(DataTypeEnum.tByteArray))
        ' A type byte for a byte array followed by the length -1 must give "invalid byte array
        ' length".
        bw.Write(-1)
        Assert.Equal("invalid byte array length", Assert.Throws(Of BW2Exception)(Function() Converter.FromReader(New BinaryReader(New MemoryStream(ms.ToArray())))).Message)
        ' A type byte one past tUniqueID is expected to be refused as "not yet implemented".
        Dim other = New Byte() {CByte(DataTypeEnum.tUniqueID) + CByte(1)}
        Assert.Equal("not yet implemented", Assert.Throws(Of BW2Exception)(Function() Converter.FromReader(New BinaryReader(New MemoryStream(other)))).Message)
    End Sub

    <Fact>
    Public Sub TruncatedByteArrayYieldsTheBytesPresent()
        Dim ms As New MemoryStream
        Dim bw As New BinaryWriter(ms)
        bw.Write(CByte(DataTypeEnum.tByteArray))
        ' The length says 200000 but only 100000 bytes follow; read from a stream that cannot
        ' seek, the result holds the 100000 present.
        bw.Write(200000)
        bw.Write(New Byte(99999) {})
        Dim nonSeekable As New NonSeekableStream(ms.ToArray())
        Dim result = DirectCast(Converter.FromReader(New BinaryReader(nonSeekable)), Byte())
        Assert.Equal(100000, result.Length)
    End Sub

    <Fact>
    Public Sub MessageIdsAreDistinct()
        ' The values are cast to Byte, so equal counts mean no two MessageID members share a byte.
        Dim values = [Enum].GetValues(GetType(MessageID)).Cast(Of Byte)().ToList()
        Assert.Equal(values.Count, values.Distinct().Count())
    End Sub

    Private Class NonSeekableStream
        Inherits MemoryStream
        Public Sub New(b As Byte())
            MyBase.New(b)
        End Sub
        ''' <summary>
        ''' Reports that it cannot seek while still being readable, the case the truncated-array
        ''' test covers.
        ''' </summary>
        Public Overrides ReadOnly Property CanSeek As Boolean
            Get
                Return False
            End Get
        End Property
    End Class
End Class
