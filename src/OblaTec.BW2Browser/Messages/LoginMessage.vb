' Builds the login request and applies the server's answer to the portal. The constructors give
' the portal a new session GUID and user name, and keep either a password with an optional
' certificate subject or a Windows Hello credential. OnRequest derives PWHash and sends a fresh
' salt encrypted with it. OnResponse needs that same PWHash to check the server's reply and
' decrypt the session key, so OnRequest must run first. The response then fills in the user id and
' GUID, the session key, the solution number ranges and, depending on server version, the recovery
' date, license data and a JWT token.
Imports OblaTec.BW2Global.Security
Imports OblaTec.BW2Global.Transport
Imports OblaTec.BW2Global
Imports System.IO

Namespace Messages
	Friend Class LoginMessage
        Inherits Message

        Private PWHash As Byte()
        Private m_userLanguages As String
		Private m_CertificateSubject As String
        Private m_WindowsHelloCredentional As WindowsHelloCredential
        Dim jwtToken As String
        Dim jwtTokenExpiration As Date
        Private m_pwd As String

        Friend Sub New(ByVal portal As Portal, ByVal username As String, ByVal password As String, ByVal certificateSubject As String)
            MyBase.New(MessageID.LoginMessageID, portal)
            ' The portal gets its new session GUID as soon as the message is constructed, before
            ' anything is sent.
            portal.m_SessionGuid = Guid.NewGuid.ToString
            portal.User.m_Name = username
			m_pwd = password
			m_CertificateSubject = certificateSubject
        End Sub

        Friend Sub New(ByVal portal As Portal, ByVal username As String, ByVal windowsHelloCredentional As WindowsHelloCredential)
            MyBase.New(MessageID.LoginMessageID, portal)
            portal.m_SessionGuid = Guid.NewGuid.ToString
            portal.User.m_Name = username
            m_WindowsHelloCredentional = windowsHelloCredentional
        End Sub

        Public ReadOnly Property UserLanguage As String
            Get
                Return m_userLanguages
            End Get
        End Property

		Public ReadOnly Property CPortalToken As String
			Get
				Return jwtToken
			End Get
		End Property

		Public ReadOnly Property CPortalTokenExpiration As Date
			Get
				Return jwtTokenExpiration
			End Get
		End Property


		''' <summary>
		''' With a certificate subject, the connection is created from the portal's certificate
		''' connection type, with the subject as the only constructor argument; otherwise the base
		''' connection is used.
		''' </summary>
		Protected Overrides Function CreateConnection() As Transport.Connection
			If Not String.IsNullOrEmpty(m_CertificateSubject) Then
				Return CType(System.Activator.CreateInstance(Me.Portal.m_CertificateConnectionType, m_CertificateSubject), Transport.Connection)
			Else
				Return MyBase.CreateConnection()
			End If
		End Function


		''' <summary>
		''' 5000 is far shorter than the 360000 used by ServerEventMessage.
		''' </summary>
		Protected Overrides Function [Timeout]() As Integer
            Return 5000
        End Function

        Protected Overrides Sub OnRequest(ByVal writer As System.IO.BinaryWriter)
            With writer
                ' The fields below must be written in exactly the order the server reads them.
                .Write(Me.Portal.SessionGuid.ToString)
                .Write(Me.Portal.GUID)
                .Write(Me.Portal.Application.m_ApplicationGuid)
                .Write(Me.Portal.User.Name)
                .Write(CByte(0))

                Dim crypto As New CryptoProvider()
                Dim salt As Byte()

                Dim signIn As Boolean = m_WindowsHelloCredentional IsNot Nothing

                ' Twenty random bytes are drawn for each login and written raw with no length
                ' prefix, so the reading side must take exactly 20.
                salt = crypto.GetRandomBytes(20)
                ' For certificate or Windows Hello sign-in, PWHash is derived from the salt
                ' itself; for a password login, it is derived from the password.
                If Not String.IsNullOrEmpty(m_CertificateSubject) OrElse signIn Then
                    Me.PWHash = crypto.GetMAC(crypto.GetMAC(salt), "pw")
                Else
                    Me.PWHash = crypto.GetMAC(crypto.GetMAC(m_pwd), "pw")
                End If
                ' The password reference is dropped once it has been hashed.
                m_pwd = Nothing

                .Write(salt)
                ' The salt encrypted under PWHash follows the plain salt.
                .Write(crypto.Encrypt(salt, Me.PWHash, EncryptionMethod.AES128, CompressionMethod.None, MessageAuthenticationMethod.None))
                .Write("")
                If Not String.IsNullOrEmpty(m_CertificateSubject) Then
                    .Write(m_CertificateSubject)
                Else
                    .Write("")
                End If

                ' The Int32 written next is 6 when a flag, signature buffer and computer name
                ' follow, and 5 otherwise, so the two layouts differ by this value.
                If signIn Then
                    .Write(6)
                    .Write(signIn)
                    If signIn Then
                        .Write(m_WindowsHelloCredentional.SignatureBuffer)
                        .Write(m_WindowsHelloCredentional.ComputerName)
                    End If
                Else
                    .Write(5)
                End If

                ' The host name, an Int32 zero and the cache's MaxVersion end the request.
                .Write(System.Net.Dns.GetHostName)
                Dim cversionPosition As Long = .BaseStream.Position
                .Write(0)
                .Write(Me.Portal.Cache.MaxVersion)
            End With

        End Sub

        Protected Overrides Sub OnResponse(ByVal reader As System.IO.BinaryReader)
            MyBase.OnResponse(reader)
            With reader
                Dim success As Byte = .ReadByte
                ' A zero first byte means failure, and the string that follows becomes the
                ' BW2Exception message.
                If success = 0 Then
                    Throw New BW2Exception(.ReadString)
                Else
                    Dim userid As Integer = .ReadInt32
                    Dim userguid As New System.Guid(.ReadBytes(16))
                    Dim strUserGuid As String = userguid.ToString
                    Dim displayUserNotLoggedIn As Integer = .ReadInt32

                    Dim serverVersion As Integer = .ReadInt32
                    Dim lupUniqueId As Int64 = .ReadInt64
                    Dim lupTime As Int64 = .ReadInt64

                    Dim userLanguage As String = .ReadString()

                    ' liefert die Zufällige Server-Salt, die, mit  PWHash verschlüsselt, als Check Feld nach SessionKey geliefert wird
                    Dim rndSalt As Byte() = .ReadBytes(20)

                    ' The 27 check bytes are compared with the first 27 bytes of the server salt
                    ' encrypted locally under PWHash; any mismatch throws before the session key
                    ' is read.
                    Dim rndSaltCheck As Byte() = .ReadBytes(27) ' 2.2.14.7 = 25   2.2.15.5 = 27 

                    Dim crypto As New CryptoProvider

                    Dim BytesChkMatch As Byte() = crypto.Encrypt(rndSalt, Me.PWHash, EncryptionMethod.AES128, CompressionMethod.None, MessageAuthenticationMethod.None)
                    For i As Integer = 0 To 26 'dies ist eine pseudo- Codepruefung, ob die Verschluesselung auf dem Server korrekt 
                        If BytesChkMatch(i) <> rndSaltCheck(i) Then Throw New BW2Exception("invalid Server")
                    Next

                    ' sessionkey empfangen
                    Dim byts As Byte() = .ReadBytes(139)
                    Dim bytsSessionKey As Byte()
                    ' The 139 session-key bytes are decrypted with PWHash, and any decryption
                    ' failure is rethrown as a BW2Exception without the original exception.
                    Try
                        ' Zuerst die Session-Key
                        bytsSessionKey = crypto.Decrypt(byts, Me.PWHash)
                    Catch
                        Throw New BW2Exception("sessionkey can't be decrypted")
                    End Try
                    ' sessionkey gesetzt, da login
                    Me.Portal.m_Key = bytsSessionKey
                    Me.Portal.m_ServerVersion = serverVersion
                    Me.Portal.User.m_ID = userid
                    Me.Portal.User.m_GUID = strUserGuid
					m_userLanguages = userLanguage
                    Dim numberOfSolutions As Integer = .ReadInt32
                    ' Solution GUIDs are lowercased with the invariant culture before being stored
                    ' with their id, and Hashtable.Add throws on a duplicate GUID.
                    Me.Portal.ConfigurationInfo.m_BusinessIDs = New Hashtable
                    For i As Integer = 1 To numberOfSolutions
                        'auslesen der nummernkreise
                        Dim busGuid As String = .ReadString.ToLower(Globalization.CultureInfo.InvariantCulture)
                        Dim boid As Int64 = .ReadInt64
                        Me.Portal.ConfigurationInfo.m_BusinessIDs.Add(busGuid, boid)
                    Next
                    ' Only when displayUserNotLoggedIn is positive does the response carry a user
                    ' name and login server name, which replace the name set at construction.
                    If displayUserNotLoggedIn > 0 Then
                        Me.Portal.User.m_Name = .ReadString()
                        Me.Portal.User.m_LoginServerName = .ReadString
                    End If

                    ' Later fields are present only for newer servers and are read in order:
                    ' recovery date ticks from version 8, license data consumed by
                    ' ClientLicenseChecker from 12, and the JWT expiration and token from 13.
                    If serverVersion >= 8 Then
                        Me.Portal.m_LastRecoverDate = New Date(.ReadInt64)
                    End If


                    If serverVersion >= 12 Then
                        ClientLicenseChecker.Initialize(reader)
                    End If

                    If serverVersion >= 13 Then
                        Dim sJwTKnExp As String = .ReadString()
                        ' The expiration string uses the "s" sortable format under invariant
                        ' culture and is converted to local time; if it cannot be parsed, the
                        ' expiration becomes the current time.
                        If Date.TryParseExact(sJwTKnExp, "s", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, jwtTokenExpiration) Then
                            jwtTokenExpiration = jwtTokenExpiration.ToLocalTime()
                        Else
                            jwtTokenExpiration = Date.Now
                        End If
                        jwtToken = .ReadString()
                    End If

                End If
            End With
        End Sub

    End Class

End Namespace
