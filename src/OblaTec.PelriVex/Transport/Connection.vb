' Transport contract that exchanges whole requests and responses as byte arrays and can be both
' closed and disposed.
Namespace Transport
	Public Interface Connection
		Inherits System.IDisposable

		Function GetRequest() As Byte()

		Sub SendResponse(b() As Byte)

		Sub Close()

	End Interface

End Namespace
