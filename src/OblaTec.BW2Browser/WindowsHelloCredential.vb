''' <summary>
''' What a Windows Hello sign-in hands to the login message: the signed challenge (Base64) and
''' the computer it was made on, with the user name and the user's public key.
''' </summary>
Public Class WindowsHelloCredential
    Public Property UserName As String
    Public Property ComputerName As String
    Public Property SignatureBuffer As String
    Public Property PublicKey As Byte()
End Class
