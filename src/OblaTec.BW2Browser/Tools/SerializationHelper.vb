' Turns a Hashtable into bytes and back. WriteHashTable writes an Int32 pair count followed by
' each key and value as length-prefixed strings through BinaryWriter, then encrypts the whole
' buffer with AES, deflate compression and HMAC-SHA256 when a key is given. ReadHashTable decrypts
' with the same key first, then reads the same layout back.
Imports OblaTec.BW2Global.Security
Imports System.IO

Namespace Tools
Public Class SerializationHelper


    Public Shared Function WriteHashTable(ByVal ht As Hashtable, Optional ByVal EncryptionKey() As Byte = Nothing) As Byte()
        Dim s As New MemoryStream
        Dim w As New BinaryWriter(s)
        ' The count comes first so the reader knows how many pairs follow.
        w.Write(ht.Count)
        For Each x As DictionaryEntry In ht
            w.Write(CStr(x.Key))
            ' CStr converts every value, so values always come back as strings.
            w.Write(CStr(x.Value))
        Next
        ' The buffer is copied out before the writer and stream are closed.
        Dim retval() As Byte = s.ToArray()
        w.Close()
        s.Close()
        If Not EncryptionKey Is Nothing Then
            retval = New CryptoProvider().Encrypt(retval, EncryptionKey, EncryptionMethod.Aes, CompressionMethod.DeflateCompression, MessageAuthenticationMethod.HmacSha256)
        End If

        Return retval
    End Function

    Public Shared Function ReadHashTable(ByVal b As Byte(), Optional ByVal EncryptionKey() As Byte = Nothing) As Hashtable
        Dim retval As New Hashtable
        If Not EncryptionKey Is Nothing Then
            ' Needs the same key that was passed to WriteHashTable.
            b = New CryptoProvider().Decrypt(b, EncryptionKey)
        End If

        Dim s As New MemoryStream(b, False)
        Dim r As New BinaryReader(s)
        ' A count of 0 or less yields an empty table.
        Dim n As Integer = r.ReadInt32
        Do While n > 0
            Dim TheKey As String = r.ReadString
            Dim TheValue As String = r.ReadString
            ' Assigning through the indexer means a repeated key overwrites the earlier value
            ' instead of throwing.
            retval(TheKey) = TheValue
            n -= 1
        Loop
        r.Close()
        s.Close()
        Return retval
    End Function

End Class
End Namespace
