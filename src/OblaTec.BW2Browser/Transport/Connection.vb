Namespace Transport
	''' <summary>
	''' Extends IDisposable, so every implementation provides Dispose alongside Close and can be
	''' released with a Using block.
	''' </summary>
	Public Interface Connection
		Inherits IDisposable
		Sub Init(ByVal portal As Portal)
		''' <summary>
		''' Synchronous counterpart of SendRequestAsync; both the request and the reply are raw
		''' bytes.
		''' </summary>
		Function SendRequest(ByVal b() As Byte) As Byte()

		''' <summary>
		''' Version async du traitement de requête
		''' </summary>
		''' <param name="b">Le contenu de la requête</param>
		''' <param name="cancelToken">Jeton d'annulation optionnel qui stoppera l'envoi de la requête vers le serveur si cela n'a pas encore débuté. Si la requête est déjà en cours, l'annulation devra intervenir au niveau de la requête elle-même -> Request.CancelRequest qui gère cela en plus du jeton d'annulation associé.</param>
		''' <remarks>Notez bien que le jeton d'annulation ne sera plus utilisable pour annuler l'éventuelle requête suite à la reconnexion automatique après perte de communication ou timeout.</remarks>
		Function SendRequestAsync(ByVal b() As Byte, cancelToken As System.Threading.CancellationToken) As System.Threading.Tasks.Task(Of Byte())

		ReadOnly Property MustEncrypt As Boolean
		Sub Close()
		Property Timeout As Integer

		''' <summary>
		''' Le nombre d'octets envoyés pour la requête + la Session + la signature pour le serveur
		''' </summary>
		Event SendProgress(sent As Integer, total As Integer)

		''' <summary>
		''' Le nombre d'octets de la requête envoyés au serveur
		''' </summary>
		Event ReceiveProgress(received As Integer, total As Integer)
		Event Closed()
	End Interface
End Namespace
