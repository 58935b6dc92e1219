Namespace Messages

    ''' <summary>
    ''' The flags byte that leads every request frame. The server (IOHandler) reads the same bits:
    ''' 1 = the body is sealed with the shared public key instead of the session key, 2 = the body
    ''' is encrypted, 4 = the body is compressed.
    ''' </summary>
    <Flags>
    Public Enum MessageEncryptionMethod As Byte
        None = 0
        Kem = 1
        Kexe = 2
        GZip = 4
    End Enum

End Namespace
