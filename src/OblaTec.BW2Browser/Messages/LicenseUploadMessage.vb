Namespace Messages

    ''' <summary>
    ''' Sends a new licence (XML text, UTF-8) that replaces the server's. The reply is the state the
    ''' server found the licence in.
    ''' </summary>
    Public Class LicenseUploadMessage
        Inherits LicenseMessage

        Public licXml As String = ""
        Public licState As Integer

        Public Sub New(ByVal portal As Portal)
            MyBase.New(portal, LicenseRequest.Upload)
        End Sub

        Protected Overrides Sub OnWriteArguments(ByVal writer As System.IO.BinaryWriter)
            Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(If(licXml, ""))
            writer.Write(bytes.Length)
            writer.Write(bytes)
        End Sub

        Protected Overrides Sub OnResponse(ByVal reader As System.IO.BinaryReader)
            licState = reader.ReadInt32()
        End Sub
    End Class

End Namespace
