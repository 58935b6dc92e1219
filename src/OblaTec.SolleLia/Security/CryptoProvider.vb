Imports System
Imports System.Text
Imports System.Security.Cryptography
Imports System.IO
Imports System.IO.Compression
Namespace Global.OblaTec.BW2Global

Namespace Security
<System.Diagnostics.DebuggerStepThrough()> _
Public Class CryptoProvider


#Region " default PublicKey for password encryption "

    ''' <summary>
    ''' Shared 16-byte array that PublicKey returns as the same instance rather than a copy.
    ''' EncryptPassword and DecryptPassword both build their key from it, so changing its contents
    ''' changes how every password is encrypted and decrypted.
    ''' </summary>
    Private Shared m_PublicKey() As Byte = New Byte(15) {}

#End Region

    ''' <summary>
    ''' Deflate compression in Encrypt runs only when the input is strictly longer than this many
    ''' bytes; an input of exactly 100 bytes is left uncompressed. The field is Shared and public,
    ''' so a change applies to every instance.
    ''' </summary>
    Public Shared MinCompressionSize As Integer = 100

#Region " RC4 Class "

    ''' <summary>
    ''' Text cipher driven by the VB runtime random generator. The key seeds Rnd, each character is
    ''' XORed with the next Rnd byte, and the result is recoded into printable characters.
    ''' Decryption reverses these steps in the opposite order. State passes between the private
    ''' helpers through the two fields, so one instance must not be used by two calls at once.
    ''' </summary>
    Public Class RC4
        Public Enum enRC4_Errors
            errRC4none = 0
            errRC4noData = 10001
            errRC4noKey = 10002
        End Enum

        Private strRC4_Key As String
        Private strRC4_Data As String

        ''' <summary>
        ''' Returns the encrypted text, not an error code. strData is a local copy here, and
        ''' EncryptRC4 rewrites it through its ByRef parameter, so the caller's variable stays
        ''' unchanged. Any error code comes back through eErr.
        ''' </summary>
        Public Function EncryptRC4Value(ByVal strData As String, ByVal strKey As String, Optional ByRef eErr As enRC4_Errors = enRC4_Errors.errRC4none) As String
            eErr = EncryptRC4(strData, strKey)
            Return strData
        End Function

        ''' <summary>
        ''' Rewrites strData in place with the stretched ciphertext. It returns errRC4noData or
        ''' errRC4noKey for empty input without touching strData. Otherwise it returns Err.Number
        ''' cast to the enum, which is 0 (errRC4none) when nothing failed.
        ''' </summary>
        Public Function EncryptRC4(ByRef strData As String, ByVal strKey As String) As enRC4_Errors
            If strData = "" Then Return enRC4_Errors.errRC4noData
            If strKey = "" Then Return enRC4_Errors.errRC4noKey

            On Error Resume Next

            strRC4_Data = strData
            strRC4_Key = strKey

            ' The seed must be reset before the XOR. Both directions then draw the same Rnd
            ' sequence for the same key, and XORing twice with it restores the text.
            RC4_Initialize()
            ' begin by doing the XOR RC4 encryption
            RC4_DoXor()
            ' next stretch it all out to make it printable
            RC4_Stretch()
            strData = strRC4_Data

            Return CType(Err.Number, enRC4_Errors)
        End Function


        ''' <summary>
        ''' Mirrors EncryptRC4Value: strData is a local copy rewritten by DecryptRC4, and that copy
        ''' is what gets returned.
        ''' </summary>
        Public Function DecryptRC4Value(ByVal strData As String, ByVal strKey As String, Optional ByRef eErr As enRC4_Errors = enRC4_Errors.errRC4none) As String
            eErr = DecryptRC4(strData, strKey)
            Return strData
        End Function

        Public Function DecryptRC4(ByRef strData As String, ByVal strKey As String) As enRC4_Errors

            If strData = "" Then Return enRC4_Errors.errRC4noData
            If strKey = "" Then Return enRC4_Errors.errRC4noKey

            On Error Resume Next

            strRC4_Data = strData
            strRC4_Key = strKey

            ' The seed is reset before the shrink, but RC4_Shrink draws no random numbers. The XOR
            ' that follows therefore uses the sequence from the start, just as encryption did.
            RC4_Initialize()
            ' begin by condensing the data down from its printable form
            RC4_Shrink()
            ' now reverse the XOR RC4 encryption
            RC4_DoXor()

            strData = strRC4_Data
            Return CType(Err.Number, enRC4_Errors)

        End Function

        ''' <summary>
        ''' Assigning a key also reseeds the generator at once, so the next RC4_DoXor call starts
        ''' from the beginning of that key's sequence.
        ''' </summary>
        Private WriteOnly Property RC4_KeyString() As String
            Set(ByVal sKeyVal As String)
                strRC4_Key = sKeyVal
                RC4_Initialize()
            End Set
        End Property

        Private Property RC4_Data() As String
            Get
                Return strRC4_Data
            End Get
            Set(ByVal strData As String)
                strRC4_Data = strData
            End Set
        End Property

        ''' <summary>
        ''' Rnd(-1) resets the VB generator to a fixed state. Each key character then reseeds it
        ''' with a value that depends on the character code and the previous Rnd output. Equal keys
        ''' therefore always produce the same sequence, and the order of the characters matters.
        ''' </summary>
        Private Sub RC4_Initialize()
            Dim iIdx As Integer

            Randomize(Rnd(-1))
            For iIdx = 1 To Len(strRC4_Key)
                Randomize(Rnd(-Rnd() * Asc(Mid(strRC4_Key, iIdx, 1))))
            Next
        End Sub

        ''' <summary>
        ''' XORs each character code with Int(Rnd * 256), a value from 0 to 255, and writes the
        ''' result back into the same position.
        ''' </summary>
        Private Sub RC4_DoXor()
            Dim byRndVal As Integer
            Dim byDataVal As Integer
            Dim lIdx As Integer

            On Error GoTo safety

            For lIdx = 1 To Len(strRC4_Data)
                byDataVal = Asc(Mid(strRC4_Data, lIdx, 1))
                byRndVal = Int(Rnd * 256)
                Mid(strRC4_Data, lIdx, 1) = Chr(byDataVal Xor byRndVal)
            Next
safety:
        End Sub

        ''' <summary>
        ''' Spreads every 3 characters over 4 printable ones. Each character emits its low 6 bits
        ''' plus 59, giving codes 59 to 122. The top 2 bits of the three characters are packed into
        ''' one residue character, as bits 5-4, 3-2 and 1-0. This split covers character codes 0 to
        ''' 255.
        ''' </summary>
        Private Sub RC4_Stretch()
            Dim intChrIdx As Integer
            Dim intByteIdx As Integer
            Dim byDataVal As Integer
            Dim byResidue As Integer

            On Error GoTo safety

            ' first initialize the final string to the proper size
            Dim size As Integer = Len(strRC4_Data)
            ' Output length is size + ceil(size / 3), one residue character per group of up to 3.
            ' For size 4: 4 + 6 \ 3 = 6, laid out as c1 c2 c3 r1 c4 r2.
            Dim strTempData As String = Space(size + (size + 2) \ 3)

            For intChrIdx = 1 To size

                byDataVal = Asc(Mid(strRC4_Data, intChrIdx, 1))
                intByteIdx = intByteIdx + 1

                Mid(strTempData, intByteIdx, 1) = Chr((byDataVal And 63) + 59)

                Select Case intChrIdx Mod 3
                    Case 1
                        ' The first character of a group contributes its top 2 bits to bits 4 and
                        ' 5 of the residue. Example: a code of 200 gives 200 \ 64 = 3, and 3 * 16
                        ' = 48.
                        byResidue = byResidue Or (byDataVal \ 64) * 16
                    Case 2
                        byResidue = byResidue Or (byDataVal \ 64) * 4
                    Case 0
                        byResidue = byResidue Or byDataVal \ 64

                        intByteIdx = intByteIdx + 1
                        Mid(strTempData, intByteIdx, 1) = Chr(byResidue + 59)

                        byResidue = 0
                End Select
            Next

            ' A trailing group of 1 or 2 characters still needs its residue character, written
            ' after the last low-bits character.
            If size Mod 3 <> 0 Then
                intByteIdx = intByteIdx + 1
                Mid(strTempData, intByteIdx, 1) = Chr(byResidue + 59)
            End If

            strRC4_Data = strTempData

safety:
        End Sub

        ''' <summary>
        ''' Reverses RC4_Stretch. Low-bits characters are read in order, the residue character of
        ''' each group is skipped, and each output character is rebuilt as (low 6 bits) Or (2
        ''' residue bits * 64).
        ''' </summary>
        Private Sub RC4_Shrink()
            Dim byDataVal As Integer
            Dim byTmpVal As Integer
            Dim byResidue As Integer
            Dim lChrIdx As Integer
            Dim lByteIdx As Integer

            On Error GoTo safety

            ' first initialize the final string to the proper size
            Dim intChrIdx As Integer
            Dim size As Integer = Len(strRC4_Data)
            ' Inverts the stretched length: from s = n + ceil(n / 3), n = s - 1 - (s - 1) \ 4. For
            ' s = 6: 5 - 1 = 4, and for s = 8: 7 - 2 = 6.
            Dim intOldFinal As Integer = size - 1 - ((size - 1) \ 4)
            Dim strTempData As String

            ' compute the size for a byte position into a character position
            strTempData = Space(intOldFinal)


            For intChrIdx = 1 To intOldFinal

                lChrIdx = lChrIdx + 1

                byTmpVal = Asc(Mid(strRC4_Data, lChrIdx, 1))
                byDataVal = byTmpVal - 59

                Select Case intChrIdx Mod 3
                    Case 1
                        ' At the start of each group, the residue sits 4 positions after the
                        ' previous one: 4, 8, 12 and so on. A short final group has its residue as
                        ' the last character, hence the clamp. For s = 6, the second group jumps
                        ' to 8 and is clamped to 6.
                        lByteIdx = lByteIdx + 4

                        If lByteIdx > size Then
                            lByteIdx = size
                        End If

                        byResidue = Asc(Mid(strRC4_Data, lByteIdx, 1)) - 59
                        byTmpVal = (byResidue \ 16 And 3) * 64

                    Case 2
                        byTmpVal = (byResidue \ 4 And 3) * 64
                    Case 0
                        byTmpVal = (byResidue And 3) * 64
                        ' After the third character of a group, this step moves past the residue
                        ' character so the next read lands on the following group's first
                        ' character.
                        lChrIdx = lChrIdx + 1
                End Select

                Mid(strTempData, intChrIdx, 1) = Chr(byDataVal Or byTmpVal)
            Next

            strRC4_Data = strTempData
safety:
        End Sub

    End Class

#End Region

#Region " static cryptographic methods: Get Random Bytes, Get MAC, Get Public Key, Compress, Decompress "

    ''' <summary>
    ''' Deflates SourceLen bytes of Source, then appends SourceLen as 4 BitConverter bytes. The
    ''' value passed in DestLen is not read. Dest and DestLen are replaced with the packed array and
    ''' its length.
    ''' </summary>
    Public Function Compress(ByRef Dest As Byte(), ByRef DestLen As Integer, ByRef Source As Byte(), ByVal SourceLen As Integer) As Integer

        Using ms As New MemoryStream(SourceLen)

            ' leaveOpen is True, so closing the DeflateStream writes its final block without
            ' closing ms. The length suffix can then be written after it.
            Using DS As New DeflateStream(ms, CompressionMode.Compress, True)
                DS.Write(Source, 0, SourceLen)
                DS.Flush()
                DS.Close()
            End Using

            ms.Write(BitConverter.GetBytes(SourceLen), 0, 4)

            Dest = ms.ToArray
            DestLen = Dest.Length

            Return DestLen

        End Using

    End Function

    ''' <summary>
    ''' Inflates the first SourceLen bytes of Source into the existing Dest buffer. It reads until
    ''' the stream ends or DestLen bytes are filled, then reports the count both in DestLen and as
    ''' the return value. Output beyond DestLen is not read.
    ''' </summary>
    Public Function DeCompress(ByRef Dest As Byte(), ByRef DestLen As Integer, ByRef Source As Byte(), ByVal SourceLen As Integer) As Integer

        Using ms As New MemoryStream(Source, 0, SourceLen, False)

            Using DS As New DeflateStream(ms, CompressionMode.Decompress)
                Dim total As Integer
                Dim count As Integer
                Do
                    count = DS.Read(Dest, total, DestLen - total)
                    total += count
                Loop While count > 0 AndAlso total < DestLen
                DestLen = total
                Return total
            End Using

        End Using

    End Function

    <DebuggerHidden()> _
    Public Shared Function PublicKey() As Byte()

        Return m_PublicKey

    End Function

    <DebuggerHidden()> _
    Public Function GetRandomBytes(ByVal Count As Integer) As Byte()
        ' Fills a new array of Count bytes from the cryptographic random generator; a Count of 0
        ' gives an empty array.
        Dim r As New RNGCryptoServiceProvider
        Dim b(Count - 1) As Byte

        r.GetBytes(b)

        Return b
    End Function

#Region " HMACSHA1 variations with MAC Key "

    <DebuggerHidden()> _
    Public Function GetMAC(ByVal s As String) As Byte()

        ' The string is hashed as its UTF-16 little-endian bytes, two per character.
        Dim enc As New UnicodeEncoding

        Return GetMAC(enc.GetBytes(s))

    End Function
    <DebuggerHidden()> _
    Public Function GetMAC(ByVal s As String, ByVal Key As Byte()) As Byte()

        Dim enc As New UnicodeEncoding

        Return GetMAC(enc.GetBytes(s), Key)

    End Function
    <DebuggerHidden()> _
    Public Function GetMAC(ByVal s As String, ByVal Key As String) As Byte()

        Dim enc As New UnicodeEncoding

        Return GetMAC(enc.GetBytes(s), enc.GetBytes(Key))

    End Function

#End Region

#Region " HMACSHA1 variations with no MAC Key "

    <DebuggerHidden()> _
    Public Function GetMAC(ByVal b As Byte()) As Byte()
        Return GetMAC(b, 0, b.Length)
    End Function
    <DebuggerHidden()> _
    Public Function GetMAC(ByVal b As Byte(), ByVal Start As Integer, ByVal Length As Integer) As Byte()

        Dim MacSuffix As Byte() = New Byte(21) {}

        Return GetMAC(b, Start, Length, MacSuffix)

    End Function

#End Region

#Region " HMACSHA1 variations with MAC Key as String "

    <DebuggerHidden()> _
    Public Function GetMAC(ByVal b As Byte(), ByVal Key As String) As Byte()
        Return GetMAC(b, 0, b.Length, Key)
    End Function

    <DebuggerHidden()> _
    Public Function GetMAC(ByVal b As Byte(), ByVal Start As Integer, ByVal Length As Integer, ByVal Key As String) As Byte()

        ' BinaryWriter.Write(String) stores a 7-bit-encoded length followed by the UTF-8 bytes, so
        ' the key "pw" becomes 3 bytes: 2, then p, then w. This is not the same key as the plain
        ' string bytes.
        Dim mstream As New MemoryStream
        Dim binwrite As New BinaryWriter(mstream)
        Dim KeyArray() As Byte
        binwrite.Write(Key)
        KeyArray = mstream.ToArray
        mstream.Close()
        binwrite.Close()
        Return GetMAC(b, Start, Length, KeyArray)

    End Function

#End Region

    <DebuggerHidden()> _
    Public Function GetMAC(ByVal b As Byte(), ByVal Key As Byte()) As Byte()
        Return GetMAC(b, 0, b.Length, Key)
    End Function
    <DebuggerHidden()> _
    Public Function GetMAC(ByVal b As Byte(), ByVal Start As Integer, ByVal Length As Integer, ByVal Key As Byte()) As Byte()

        ' Key is ByVal, so ReDim Preserve builds a new 64-byte array for this call only. Shorter
        ' keys are zero-padded and longer ones cut to 64 bytes. The caller's array is untouched.
        ReDim Preserve Key(63)

        Dim sha As New HMACSHA1(Key)

        sha.ComputeHash(b, Start, Length)

        ' The result is the 20-byte HMAC-SHA1 of bytes Start to Start + Length - 1.
        Return sha.Hash

    End Function

    <DebuggerHidden()> _
    Public Function EncryptPassword(ByVal password As Byte()) As (EncryptedPassword As String, Seed As Integer)

        ' The random salt fills the first 4 bytes of the key, ahead of the PublicKey bytes. The
        ' caller must keep the returned Seed, because DecryptPassword rebuilds the same key from
        ' it. The salt is not passed as Encrypt's Seed, so the IV comes from a seed of 0.
        Dim salt As Integer = BitConverter.ToInt32(GetRandomBytes(4), 0)

        Dim key As Byte() = New Byte(PublicKey.Length + 4 - 1) {}

        Array.Copy(PublicKey(), 0, key, 4, PublicKey.Length)

        Array.Copy(BitConverter.GetBytes(salt), 0, key, 0, 4)

        ' Uses RC2, no compression and an HMAC-SHA1 trailer, then converts the bytes to text with
        ' BinaryConverter. DecryptPassword expects exactly this form.
        Dim encrypted As String = BinaryConverter.ByteArrayToText(Encrypt(password, key, EncryptionMethod.RC2_128Bit, CompressionMethod.None, MessageAuthenticationMethod.SHA1))

        Return (EncryptedPassword:=encrypted, Seed:=salt)

    End Function


    <DebuggerHidden()> _
    Public Function EncryptPassword(ByVal password As String) As (EncryptedPassword As String, Seed As Integer)

        ' Passwords are UTF-8 encoded here, matching the Encoding.UTF8 decode in DecryptPassword.
        Return EncryptPassword(System.Text.Encoding.UTF8.GetBytes(password))

    End Function


#End Region

#Region " Encrypt / Decrypt methods "

#Region " Encrypt methods "

    <DebuggerHidden()> _
    Public Function Encrypt(ByVal b As Byte(), ByVal Key As String, ByVal Encryption As EncryptionMethod, ByVal Compression As CompressionMethod, ByVal Authentication As MessageAuthenticationMethod) As Byte()

        Return Encrypt(b, Key, 0, Encryption, Compression, Authentication)

    End Function

    <DebuggerHidden()> _
    Public Function Encrypt(ByVal b As Byte(), ByVal Key As String, ByVal Seed As Integer, ByVal Encryption As EncryptionMethod, ByVal Compression As CompressionMethod, ByVal Authentication As MessageAuthenticationMethod) As Byte()

        Dim enc As New UnicodeEncoding

        ' String keys become UTF-16 bytes before hashing, so the same text used as a String key
        ' and as a Byte() key of different bytes gives different ciphers.
        Return Encrypt(b, enc.GetBytes(Key), Seed, Encryption, Compression, Authentication)

    End Function

    <DebuggerHidden()> _
    Public Function Encrypt(ByVal b As Byte(), ByVal Key As Byte(), ByVal Encryption As EncryptionMethod, ByVal Compression As CompressionMethod, ByVal Authentication As MessageAuthenticationMethod) As Byte()

        Return Encrypt(b, Key, 0, Encryption, Compression, Authentication)

    End Function

    <DebuggerHidden()> _
    Public Function Encrypt(ByVal s As String, ByVal Key As String, ByVal Encryption As EncryptionMethod, ByVal Compression As CompressionMethod, ByVal Authentication As MessageAuthenticationMethod) As String

        Dim enc As New UnicodeEncoding
        Dim b As Byte()
        b = enc.GetBytes(s)

        b = Encrypt(b, Key, 0, Encryption, Compression, Authentication)

        ' Encrypts the UTF-16 bytes of s and Base64-encodes the result. The String Decrypt
        ' overload reverses both steps.
        Return Convert.ToBase64String(b)

    End Function

    ''' <summary>
    ''' Pipeline: hash the key, compress, encrypt, append a MAC over the ciphertext, then append
    ''' three bytes for the encryption, compression and authentication methods. Decrypt reads those
    ''' three trailer bytes to undo the steps in reverse order. The same Key and Seed must be used
    ''' on both sides.
    ''' </summary>
    <DebuggerHidden()> _
    Public Function Encrypt(ByVal b As Byte(), ByVal Key As Byte(), ByVal Seed As Integer, ByVal Encryption As EncryptionMethod, ByVal Compression As CompressionMethod, ByVal Authentication As MessageAuthenticationMethod) As Byte()

        Dim MacSuffix As Byte() = New Byte(63) {}
        Dim sha512 As New SHA512Managed
        Dim flags As Integer
        Dim CheckSum As Byte()

        'All inputs to the Encrypt method get hashed to 64 bytes using SHA512, which is convenient lenth for other methods (e.g. SHA1 and RC4)
        Key = sha512.ComputeHash(Key)

        '----- Compression
        Try
            Select Case Compression
                Case CompressionMethod.None
                Case CompressionMethod.DeflateCompression

                    ' Short inputs skip Deflate, and the flag is reset to None so the trailer
                    ' tells Decrypt not to inflate. For example, an 80-byte input is stored
                    ' uncompressed even when Deflate was requested.
                    If b.Length > MinCompressionSize Then

                        Dim DestLen As Integer = b.Length

                        BitConverter.GetBytes(DestLen)

                        DestLen = DestLen + CInt(DestLen * 0.01) + 12

                        Dim CprsData As Byte() = Nothing

                        ' Compress overwrites DestLen with the real packed length, which includes
                        ' its 4-byte length suffix that Decrypt reads back.
                        Compress(CprsData, DestLen, b, b.Length)

                        b = CprsData

                    Else
                        Compression = CompressionMethod.None
                    End If

                Case CompressionMethod.GZip

                    Using ms As New MemoryStream()
                        ' leaveOpen is True, so disposing the GZipStream flushes its footer into
                        ' ms before ToArray copies it.
                        Using gz As New GZipStream(ms, CompressionMode.Compress, True)
                            gz.Write(b, 0, b.Length)
                        End Using
                        b = ms.ToArray()
                    End Using

                Case Else
                    Throw New ArgumentException("invalid value for parameter 'Compression'")
            End Select
        Catch ex As Exception
            Throw New BW2Exception("error in compressing data", ex)
        End Try

        '----- Encryption
        Try
            Select Case Encryption
                Case EncryptionMethod.None
                Case Else
                    ' the key for each encryptionmethod is derived based on the KeyString and the Seed
                    Dim byBV As Byte() = Key
                    ' The IV is the 4 bytes of Seed + 7, zero-padded to 16 bytes. The addition is
                    ' overflow-checked, so a Seed above Int32.MaxValue - 7 throws, and that
                    ' exception surfaces wrapped in BW2Exception.
                    Dim reallyshort As Byte() = BitConverter.GetBytes(Seed + 7)
                    Dim sc As SymmetricAlgorithm

                    Select Case Encryption
                        Case EncryptionMethod.RC2_128Bit
                            sc = SymmetricAlgorithm.Create("RC2")
                            ' RC2 uses the first 16 bytes of the SHA-512 key hash and AES uses the
                            ' first 32. The remaining bytes of the hash only feed the MAC key.
                            ReDim Preserve byBV(15)
                            ReDim Preserve reallyshort(15)
                        Case EncryptionMethod.Aes
                            sc = Aes.Create()
                            ReDim Preserve byBV(31)
                            ReDim Preserve reallyshort(15)
                        Case Else
                            sc = SymmetricAlgorithm.Create("RC2")
                            ReDim Preserve byBV(15)
                            ReDim Preserve reallyshort(15)
                    End Select

                    b = sc.CreateEncryptor(byBV, reallyshort).TransformFinalBlock(b, 0, b.Length)

            End Select
        Catch ex As Exception
            Throw New BW2Exception("error in encrypting data", ex)
        End Try

        '----- Authentication
        Select Case Authentication
            Case MessageAuthenticationMethod.None
                ' Even without a MAC, 3 bytes are reserved so the method trailer has room.
                ReDim CheckSum(2)
            Case MessageAuthenticationMethod.SHA1
                Array.Copy(Key, MacSuffix, 64)
                Dim sha As New HMACSHA1(MacSuffix)
                CheckSum = sha.ComputeHash(b)
                ' The 20-byte HMAC-SHA1 grows to 23 bytes, leaving the last 3 for the method
                ' trailer. HMAC-SHA256 likewise grows from 32 to 35 bytes.
                ReDim Preserve CheckSum(CheckSum.Length + 2)
            Case MessageAuthenticationMethod.HmacSha256
                Array.Copy(Key, MacSuffix, 64)
                Dim sha As New HMACSHA256(MacSuffix)
                CheckSum = sha.ComputeHash(b)
                ReDim Preserve CheckSum(CheckSum.Length + 2)
            Case Else
                Throw New ArgumentException("invalid value for parameter 'Authentication'")
        End Select
        ' flags first holds the payload length, which is where the checksum block starts. It is
        ' then reused for the total length when the trailer is written.
        flags = b.Length

        '----- Add checksum & flags to the bytearray that will be returned
        ReDim Preserve b(b.Length + CheckSum.Length - 1)
        ' Example: a 32-byte ciphertext with SHA1 becomes 55 bytes, with the MAC at indexes 32 to
        ' 51 and the method bytes at 52, 53 and 54.
        Array.Copy(CheckSum, 0, b, flags, CheckSum.Length)
        flags = b.Length
        b(flags - 3) = Encryption
        b(flags - 2) = Compression
        b(flags - 1) = Authentication

        Return b

    End Function

    Private Function MaskKey(ByVal Key As Byte()) As Byte()

        ' The 45-byte prefix is both the HMAC-SHA1 key and the filler for the tail of the result.
        Dim maskKeyPrefix As Byte() = New Byte(44) {}

        Dim sha As New HMACSHA1(maskKeyPrefix)
        sha.ComputeHash(Key)
        Dim cipher As Byte() = sha.Hash
        ReDim Preserve cipher(cipher.Length + Key.Length - 1)
        Array.Copy(Key, cipher, Key.Length)
        Dim offset As Integer = cipher.Length
        ' The result is fixed at 128 bytes, truncated if longer. When fewer bytes were filled, the
        ' gap after offset is copied from maskKeyPrefix.
        ReDim Preserve cipher(127)
        If offset < 128 Then
            Array.Copy(maskKeyPrefix, 0, cipher, offset, Math.Min(maskKeyPrefix.Length, 128 - offset))
        End If
        Return cipher

    End Function

#End Region

#Region " Decrypt methods "

    <DebuggerHidden()> _
    Public Function DecryptPassword(ByVal encrypted As String, ByVal salt As Integer) As String

        ' Null or empty text gives an empty string without any decryption.
        If String.IsNullOrEmpty(encrypted) Then Return String.Empty

        Dim pk As Byte() = PublicKey()

        ' Rebuilds the EncryptPassword key layout: 4 salt bytes, then the PublicKey bytes. The
        ' salt must be the Seed that EncryptPassword returned.
        Dim key As Byte() = New Byte(pk.Length + 4 - 1) {}

        Array.Copy(pk, 0, key, 4, pk.Length)

        Array.Copy(BitConverter.GetBytes(salt), 0, key, 0, 4)

        Dim decryptedpw As Byte() = Decrypt(BinaryConverter.TextToByteArray(encrypted), key)

        Return Encoding.UTF8.GetString(decryptedpw)

    End Function

    <DebuggerHidden()> _
    Public Function Decrypt(ByVal b As Byte(), ByVal Key As String) As Byte()

        Return Decrypt(b, Key, 0)

    End Function

    <DebuggerHidden()> _
    Public Function Decrypt(ByVal b As Byte(), ByVal Key As String, ByVal Seed As Integer) As Byte()

        Dim enc As New UnicodeEncoding

        Return Decrypt(b, enc.GetBytes(Key), Seed)

    End Function

    <DebuggerHidden()> _
    Public Function Decrypt(ByVal b As Byte(), ByVal Key As Byte()) As Byte()

        Return Decrypt(b, Key, 0)

    End Function

    <DebuggerHidden()> _
    Public Function Decrypt(ByVal s As String, ByVal Key As String) As String

        Dim b As Byte()
        Dim enc As New UnicodeEncoding
        b = Convert.FromBase64String(s)

        b = Decrypt(b, Key, 0)

        Return enc.GetString(b)

    End Function
    <DebuggerHidden()> _
    Public Function Decrypt(ByVal b As Byte(), ByVal Key As Byte(), ByVal Seed As Integer) As Byte()

        Dim MacSuffix As Byte() = New Byte(63) {}
        Dim CheckSum As Byte()
        Dim size As Integer
        Dim Encryption As EncryptionMethod
        Dim Compression As CompressionMethod
        Dim Authentication As MessageAuthenticationMethod
        Dim sha512 As New SHA512Managed

        ' The method trailer is read from the last 3 bytes. Casting a byte to an enum does not
        ' check its value, so these Catch blocks fire only when the array has fewer than 3 bytes.
        size = b.Length
        Try
            Encryption = CType(b(size - 3), EncryptionMethod)
        Catch
            Throw New Exception("invalid encryption method")
        End Try
        Try
            Compression = CType(b(size - 2), CompressionMethod)
        Catch
            Throw New Exception("invalid compression method")
        End Try
        Try
            Authentication = CType(b(size - 1), MessageAuthenticationMethod)
        Catch
            Throw New Exception("invalid authentication method")
        End Try

        ' The key is hashed exactly as in Encrypt, giving the same cipher key, IV seed handling
        ' and MAC key.
        Key = sha512.ComputeHash(Key)

        size = b.Length

        '----- Authentication
        Select Case Authentication
            Case MessageAuthenticationMethod.None
                ' Drops the 3 trailer bytes and keeps size - 3.
                ReDim Preserve b(size - 4)
            Case MessageAuthenticationMethod.SHA1
                Array.Copy(Key, MacSuffix, 64)
                Dim sha As New HMACSHA1(MacSuffix)
                ' The MAC covers everything before the 23-byte tail. For size 55 it is computed
                ' over bytes 0 to 31 and compared with bytes 32 to 51. A mismatch throws a plain
                ' Exception, which is not wrapped, and the data is not decrypted. The array then
                ' keeps size - 23 bytes.
                CheckSum = sha.ComputeHash(b, 0, size - 23)
                For idx As Integer = 0 To 19
                    If b(size - 23 + idx) <> CheckSum(idx) Then Throw New Exception("Invalid Hashcode")
                Next
                ReDim Preserve b(size - 24)
            Case MessageAuthenticationMethod.HmacSha256
                Array.Copy(Key, MacSuffix, 64)
                Dim sha As New HMACSHA256(MacSuffix)
                ' Same check as SHA1 with a 35-byte tail: 32 MAC bytes plus 3 trailer bytes.
                CheckSum = sha.ComputeHash(b, 0, size - 35)
                For idx As Integer = 0 To 31
                    If b(size - 35 + idx) <> CheckSum(idx) Then Throw New Exception("Invalid Hashcode")
                Next
                ReDim Preserve b(size - 36)
        End Select

        '----- Decryption
        Try
            Select Case Encryption

                Case EncryptionMethod.None
                Case Else
                    Dim bv As Byte() = Key
                    ' The Seed must equal the one given to Encrypt, or the IV differs and
                    ' decryption fails or yields wrong bytes.
                    Dim shortbv As Byte() = BitConverter.GetBytes(Seed + 7)
                    Dim sc As SymmetricAlgorithm
                    Select Case Encryption

                        Case EncryptionMethod.RC2_128Bit
                            sc = SymmetricAlgorithm.Create("RC2")
                            ReDim Preserve bv(15)
                            ReDim Preserve shortbv(15)
                        Case EncryptionMethod.Aes
                            sc = Aes.Create()
                            ReDim Preserve bv(31)
                            ReDim Preserve shortbv(15)
                        Case Else
                            ' Unlike Encrypt, unknown method values are rejected here. The Catch
                            ' below turns that into a BW2Exception without the inner exception.
                            Throw New Exception("unknown Decryption")
                    End Select
                    b = sc.CreateDecryptor(bv, shortbv).TransformFinalBlock(b, 0, b.Length)

            End Select
        Catch ex As Exception
            Throw New BW2Exception("error in decrypting data")
        End Try

        '----- decompression
        Try
            Select Case Compression
                Case CompressionMethod.None
                Case CompressionMethod.DeflateCompression
                    ' Encrypt's Deflate output ends with the original length, so the last 4 bytes
                    ' give the size. The buffer is enlarged the same way Encrypt sizes it: an
                    ' original of 1000 bytes gives a 1022-byte buffer.
                    Dim Dlen As Integer = BitConverter.ToInt32(b, b.GetUpperBound(0) - 3)
                    Dlen = Dlen + CInt(Dlen * 0.01) + 12
                    Dim DeCprsData(Dlen - 1) As Byte
                    ' Only Length - 4 bytes are inflated, so the length suffix never reaches the
                    ' Deflate decoder. DeCompress sets Dlen to the bytes actually produced, and
                    ' the ReDim trims the buffer to that count, 1000 in the example.
                    DeCompress(DeCprsData, Dlen, b, b.Length - 4)
                    ReDim Preserve DeCprsData(Dlen - 1)
                    b = DeCprsData
                Case CompressionMethod.GZip
                    Using ms As New MemoryStream(b, False), gz As New GZipStream(ms, CompressionMode.Decompress), result As New MemoryStream()
                        gz.CopyTo(result)
                        b = result.ToArray()
                    End Using
            End Select
        Catch ex As Exception
            Throw New BW2Exception("error in decompressing data")
        End Try


        Return b

    End Function

    <DebuggerHidden()> _
    Public Shared Sub EncryptRC4(ByRef ByteArray As Byte(), ByVal sKey As String)
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim t As Byte
        Dim sBox(255) As Byte
        Prepare_RC4_Key(sBox, sKey)

        For i = 0 To ByteArray.Length - 1
            j = (j + 1) Mod 256
            ' Indices wrap modulo 256. The CInt forces the sum of two bytes into Integer
            ' arithmetic, so values up to 510 do not overflow a Byte.
            k = (k + sBox(j)) Mod 256
            t = sBox(j)
            sBox(j) = sBox(k)
            sBox(k) = t
            'Calculate RC4 Byte and XOR into existing byte
            ByteArray(i) = ByteArray(i) Xor sBox((CInt(sBox(j)) + sBox(k)) Mod 256)
        Next i
    End Sub

    ''' <summary>
    ''' RC4 key schedule. sBox starts as the identity permutation 0 to 255 and is then shuffled by
    ''' swaps driven by the repeated key.
    ''' </summary>
    Private Shared Sub Prepare_RC4_Key(ByRef sBox As Byte(), ByVal sKey As String)
        'Prepare_RC4_Key will use the sKey string passed in to fill
        'the sBox array which will be returned to the calling process.
        Dim a As Integer
        Dim b As Integer
        Dim sTempKey(255) As Byte
        Dim KeyLen As Integer
        Dim keyByte As Byte
        Dim keyVal As Integer
        Dim tempSwap As Byte

        'Initialise sBox
        For a = 0 To 255
            sBox(a) = CByte(a)
        Next a

        'Set up temporary 256 byte key string
        KeyLen = Len(sKey)

        For a = 0 To KeyLen - 1
            ' Only the low 8 bits of each character code are used. Each key character is repeated
            ' every KeyLen positions: with key "abc", positions 0, 3, 6 and so on get "a".
            keyByte = CByte(Asc(sKey(a)) And 255)
            For b = a To 255 Step KeyLen
                sTempKey(b) = keyByte
            Next b
        Next a

        'Reset b
        b = 0
        'Generate sBox values based on sTempKey
        For a = 0 To 255
            ' j accumulates sBox(a) + key byte modulo 256. Each step swaps two entries, so sBox
            ' stays a permutation of 0 to 255.
            keyVal = (CInt(sBox(a)) + sTempKey(a)) Mod 256
            b = (b + keyVal) Mod 256
            'Swap values pointed to by a & b
            tempSwap = sBox(a)
            sBox(a) = sBox(b)
            sBox(b) = tempSwap
        Next a
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Null, empty and whitespace-only passwords all return "" without hashing.
    ''' </summary>
    Public Shared Function GetPasswordHashSHA1(ByVal strPassword As String) As String
        'Not a password? Set default value
        If strPassword Is Nothing Then Return ""

        'Blank password? Set default value
        If strPassword.Trim.Length = 0 Then Return ""

        'Compute hashcode
        Dim s As New CryptoProvider
        ' Two HMAC-SHA1 rounds are applied. The inner round hashes the UTF-16 password bytes
        ' through the single-argument byte overload. The outer round hashes those 20 bytes again,
        ' keyed with "pw" in its BinaryWriter length-prefixed form.
        Dim a() As Byte = s.GetMAC(s.GetMAC(strPassword), "pw")
        Dim strHash As String = BinaryConverter.ByteArrayToText(a)

        If strHash = "NULL" Then
            strHash = ""
        Else
            ' Drops the first two characters of BinaryConverter's text form. "NULL" is mapped to
            ' "" instead.
            strHash = strHash.Substring(2)
        End If

        'Return hashcode
        Return strHash
    End Function

End Class
End Namespace
End Namespace
