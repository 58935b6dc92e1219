Imports OblaTec.BW2Global.Transport

Namespace Messages

    ''' <summary>
    ''' Base of the licence requests. All travel as MessageID.LicenseMessageID; the first Int32 of
    ''' the body says which request it is (the server's HandleLicenseLeaseMessage reads the same).
    ''' </summary>
    Public MustInherit Class LicenseMessage
        Inherits Message

        Protected Enum LicenseRequest As Integer
            Lease = 1
            Release = 2
            QueryInfo = 3
            Upload = 4
            Remove = 5
        End Enum

        Private ReadOnly m_Request As LicenseRequest

        Protected Sub New(ByVal portal As Portal, ByVal request As LicenseRequest)
            MyBase.New(MessageID.LicenseMessageID, portal)
            m_Request = request
        End Sub

        Protected NotOverridable Overrides Sub OnRequest(ByVal writer As System.IO.BinaryWriter)
            writer.Write(CInt(m_Request))
            OnWriteArguments(writer)
        End Sub

        ''' <summary>
        ''' Writes what follows the request number.
        ''' </summary>
        Protected Overridable Sub OnWriteArguments(ByVal writer As System.IO.BinaryWriter)
        End Sub
    End Class

End Namespace
