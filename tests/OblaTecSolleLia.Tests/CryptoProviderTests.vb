Imports System.Text
Imports OblaTec.BW2Global.Security

Public Class CryptoProviderTests

    ''' <summary>
    ''' "portal data" 200 times with commas is 2399 bytes of repeated text, enough for Deflate to
    ''' keep the result below the input size even with the added bytes.
    ''' </summary>
    Private Shared ReadOnly Payload As Byte() = Encoding.UTF8.GetBytes(String.Join(",", Enumerable.Repeat("portal data", 200)))

    <Fact>
    Public Sub EncryptedCompressedAuthenticatedDataDecryptsToTheOriginal()
        Dim c As New CryptoProvider
        ' The number 42 given here is given to Decrypt too; the round trip needs the same key and
        ' number.
        Dim enc = c.Encrypt(Payload, "session key", 42, EncryptionMethod.RC2_128Bit, CompressionMethod.DeflateCompression, MessageAuthenticationMethod.SHA1)
        Assert.True(enc.Length < Payload.Length)
        ' the three trailing bytes name the methods used
        Assert.Equal({CByte(EncryptionMethod.RC2_128Bit), CByte(CompressionMethod.DeflateCompression), CByte(MessageAuthenticationMethod.SHA1)}, enc.Skip(enc.Length - 3).ToArray())
        Assert.Equal(Payload, c.Decrypt(enc, "session key", 42))
    End Sub

    <Fact>
    Public Sub SmallDataIsLeftUncompressed()
        Dim c As New CryptoProvider
        Dim small As Byte() = Encoding.UTF8.GetBytes("short")
        Dim enc = c.Encrypt(small, "k", EncryptionMethod.None, CompressionMethod.DeflateCompression, MessageAuthenticationMethod.None)
        ' The byte before the last is the compression method: Deflate was asked for, but on five
        ' bytes None is recorded.
        Assert.Equal(CByte(CompressionMethod.None), enc(enc.Length - 2))
        Assert.Equal(small, c.Decrypt(enc, "k"))
    End Sub

    <Fact>
    Public Sub StringEncryptionRoundTripsThroughBase64()
        Dim c As New CryptoProvider
        ' The string overload yields a string that Decrypt(String, key) takes back; the ü checks
        ' that non-ASCII text survives.
        Dim s = c.Encrypt("Grüezi", "key", EncryptionMethod.RC2_128Bit, CompressionMethod.None, MessageAuthenticationMethod.SHA1)
        Assert.Equal("Grüezi", c.Decrypt(s, "key"))
    End Sub

    <Fact>
    Public Sub AlteredDataOrWrongKeyIsRefused()
        Dim c As New CryptoProvider
        Dim enc = c.Encrypt(Payload, "key", EncryptionMethod.RC2_128Bit, CompressionMethod.DeflateCompression, MessageAuthenticationMethod.SHA1)
        Dim altered = CType(enc.Clone(), Byte())
        ' One bit flipped at offset 5 is expected to fail the SHA1 check with "Invalid Hashcode";
        ' the wrong key only has to throw something.
        altered(5) = altered(5) Xor CByte(1)
        Assert.Equal("Invalid Hashcode", Assert.ThrowsAny(Of Exception)(Function() c.Decrypt(altered, "key")).Message)
        Assert.ThrowsAny(Of Exception)(Function() c.Decrypt(enc, "other key"))
    End Sub

    <Fact>
    Public Sub PasswordsRoundTripWithTheirSalt()
        Dim c As New CryptoProvider
        Dim r = c.EncryptPassword("s3cret!")
        Assert.StartsWith("0x", r.EncryptedPassword)
        Assert.Equal("s3cret!", c.DecryptPassword(r.EncryptedPassword, r.Seed))
        ' An empty encrypted password gives an empty string, while a seed off by one is expected
        ' to throw.
        Assert.Equal(String.Empty, c.DecryptPassword("", r.Seed))
        Assert.ThrowsAny(Of Exception)(Function() c.DecryptPassword(r.EncryptedPassword, r.Seed + 1))
    End Sub

    <Fact>
    Public Sub PasswordHashIsHexWithoutPrefixAndEmptyForBlankPasswords()
        Dim h = CryptoProvider.GetPasswordHashSHA1("pw")
        ' Forty uppercase hex digits make 20 bytes, the SHA-1 length, with no "0x" prefix, unlike
        ' EncryptPassword's output; the hash changes with letter case, and blank or Nothing input
        ' gives "".
        Assert.Matches("^[0-9A-F]{40}$", h)
        Assert.Equal(h, CryptoProvider.GetPasswordHashSHA1("pw"))
        Assert.NotEqual(h, CryptoProvider.GetPasswordHashSHA1("pW"))
        Assert.Equal("", CryptoProvider.GetPasswordHashSHA1("   "))
        Assert.Equal("", CryptoProvider.GetPasswordHashSHA1(Nothing))
    End Sub
End Class
