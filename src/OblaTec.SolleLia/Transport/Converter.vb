' Encodes values and string-keyed dictionaries into a tagged binary layout and decodes them back.
' Each value starts with one DataTypeEnum tag byte: byte arrays and MemoryStreams then carry an
' Int32 length and the raw bytes, Guids carry 16 bytes, and strings carry a BinaryWriter
' length-prefixed string. ToArray writes an entry count and then key/value pairs through ToWriter,
' and the two-argument FromReader reads that same layout back through the one-argument FromReader.
Imports System.IO
Namespace Global.OblaTec.BW2Global

Namespace Transport
Public Class Converter

    Public Sub New()
    End Sub

    Public Shared Sub ToWriter(ByVal bw As BinaryWriter, ByVal o As Object)
        ' write the type of the data 
        If TypeOf o Is MemoryStream Then
            Dim ms As MemoryStream = DirectCast(o, MemoryStream)
            bw.Write(CType(DataTypeEnum.tByteArray, Byte))
            ' CInt throws OverflowException for a stream longer than Int32.MaxValue bytes.
            bw.Write(CInt(ms.Length))
            ' WriteTo copies the whole content whatever the current Position, so the byte count
            ' matches the Length just written.
            ms.WriteTo(bw.BaseStream)
        ElseIf TypeOf o Is Byte() Then
            Dim a As Byte() = DirectCast(o, Byte())
            bw.Write(CType(DataTypeEnum.tByteArray, Byte))
            bw.Write(a.Length)
            bw.Write(a)
        ElseIf TypeOf o Is Guid Then
            bw.Write(CType(DataTypeEnum.tUniqueID, Byte))
            bw.Write(CType(o, Guid).ToByteArray)
        ElseIf TypeOf o Is String Then
            bw.Write(CType(DataTypeEnum.tString, Byte))
            bw.Write(CType(o, String))
        Else
            bw.Write(CType(DataTypeEnum.tString, Byte))
            ' Nothing becomes an empty string, and any other type travels as its ToString text, so
            ' an Integer 42 reads back as the String "42".
            bw.Write(If(o Is Nothing, String.Empty, o.ToString()))
        End If
    End Sub

    Public Shared Function FromReader(ByVal br As BinaryReader) As Object
        Dim o As Object
        Dim dt As DataTypeEnum = br.ReadByte()
        If dt = DataTypeEnum.tByteArray Then
            Dim length As Int32 = br.ReadInt32()
            o = ReadByteArray(br, length)
        ElseIf dt = DataTypeEnum.tString Then
            o = br.ReadString()
        ElseIf dt = DataTypeEnum.tUniqueID Then
            o = New Guid(br.ReadBytes(16))
        Else
            ' Only the three tags written by ToWriter decode; for example tLong (0) or EndOfStream
            ' (255) throws here.
            Throw New BW2Exception("not yet implemented")
        End If
        Return o
    End Function

    Private Shared Function ReadByteArray(ByVal br As BinaryReader, ByVal length As Int32) As Byte()
        If length < 0 Then
            Throw New BW2Exception("invalid byte array length")
        End If
        Dim s As Stream = br.BaseStream
        ' With 10 bytes declared but only 4 left in a seekable stream, the chunked path below runs
        ' instead.
        If s.CanSeek AndAlso length <= s.Length - s.Position Then
            Return br.ReadBytes(length)
        End If
        ' read in chunks so that memory grows only with the data actually present
        Using ms As New MemoryStream()
            Dim remaining As Int32 = length
            While remaining > 0
                Dim chunk As Byte() = br.ReadBytes(Math.Min(remaining, 81920))
                ' A stream that ends early stops the loop without an error, so the array can be
                ' shorter than the declared length.
                If chunk.Length = 0 Then
                    Exit While
                End If
                ms.Write(chunk, 0, chunk.Length)
                remaining -= chunk.Length
            End While
            Return ms.ToArray()
        End Using
    End Function

    Public Shared Function ToArray(ByVal params As IDictionary) As Byte()
        ' serialize it
        Dim ms As New MemoryStream
        Dim bw As New BinaryWriter(ms)
        Try
            bw.Write(params.Count)
            Dim de As IDictionaryEnumerator = params.GetEnumerator
            While de.MoveNext
                bw.Write(CType(de.Key, String))
                ToWriter(bw, de.Value)
            End While
            Return ms.ToArray
        Finally
            ' Closing the writer also closes ms; ToArray has already copied its bytes.
            bw.Close()
        End Try
    End Function

    Public Shared Function FromReader(ByVal br As BinaryReader, ByVal dict As IDictionary) As IDictionary
        Dim total As Int32 = br.ReadInt32
        ' A count of zero or less adds nothing, and a repeated key goes to dict.Add as is.
        For i As Integer = 1 To total
            Dim key As String = br.ReadString
            Dim value As Object = FromReader(br)
            dict.Add(key, value)
        Next
        Return dict
    End Function

End Class
End Namespace
End Namespace
