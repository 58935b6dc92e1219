'*************************************************************************************************************************
''' <summary>
''' WebService oder Dll hat dieses Interface und verifiziert </summary>
Public Interface IWindowsHelloVerifyService

	''' <summary>
	''' The challenge and public key are passed as raw bytes and the signature as a string. The
	''' return value tells whether the sign-in was accepted.
	''' </summary>
	Function SignInWithWindowsHello(ByVal challenge As Byte(), ByVal publicKey As Byte(), signatureMessage As String) As Boolean

End Interface
