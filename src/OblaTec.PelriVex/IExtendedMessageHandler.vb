Imports System.IO

'*************************************************************************************************************************
''' <summary>
'''   Interface that extends the behaviour of the message handling
'''   <para>
'''   This interface servers only and exclusively for specific approaches like
'''   NotifyMessages, passing client GUID to server, custom authentication, etc...
'''   Do not use it to implement usual functionalities, unless you have a very
'''   good reason to do it. <br />
'''   Please note that all required functionalities that may benefit others should
'''   be placed inside binary files BW2Classes.dll and BW2Windows.dll
'''   </para>
''' </summary>
Public Interface IExtendedMessageHandler

	''' <summary>
	'''   Virtual function that is called just after starting the processing of the message
	'''   received by the server.
	'''   <para>
	'''	  Use it if you need to get the client information before the request processing
	'''   </para>
	''' </summary>
	''' <param name="messageReader">Binary Reader where the message resides. <br />
	'''   Be sure to leave the reader in the proper aligment after reading info
	'''   that is not part of the original message. For example, in case you read the client GUID,
	'''   leave the original message reader INTACT! Otherwise the server will not be
	'''   able to read correctly the message.
	'''   <remarks>
	'''   The server application will use this stream to process the message itself.
	'''   </remarks>
	''' </param>
	''' <param name="session">Session that is processing this message</param>
	''' <param name="requestId">Unique identifier for this message</param>
	''' <remarks>
	'''   Use this interface function if you need to gather the information about
	'''   the client before starting the processing of the message
	''' </remarks>
	Sub BeginRequest(messageReader As BinaryReader, session As Session, requestId As Long)

	''' <summary>
	'''   Virtual function that is called just before ending the processing of the message
	'''   received by the server.
	'''   <para>
	'''	  Use it if you need to append extra information to the response message.
	'''   </para>
	''' </summary>
	''' <param name="messageWriter">Binary Writer where the response message resides.
	'''    Be sure to leave the reader in the proper aligment after inserting info
	'''    that is not part of the original message. For example, in case you insert the client GUID,
	'''    leave the original message writer INTACT! Otherwise the client will not be
	'''    able to read correctly the message.
	'''   <remarks>
	'''   The server application will use this stream to process the message itself.
	'''   </remarks>
	''' </param>
	''' <param name="requestId">Unique identifier for this message</param>
       Sub EndRequest(messageWriter As BinaryWriter, requestId As Long)

	''' <summary>
	''' Unlike the two request hooks, this takes no message stream and no request id.
	''' </summary>
	Function WaitServerEvents() As Integer

End Interface

''' <summary>
''' Backed by Short with explicit numbers. Server-side levels 1 to 7 run from error down to
''' detailed information, and client-reported levels use 20 to 25. A new level must not reuse
''' any of these numbers.
''' </summary>
Public Enum ServerLogType As Short
	''' <summary>
	'''   Program or system error that should be looked at soon
	''' </summary>
	[Error] = 1
	''' <summary>
	'''   Database error, needs to be fixed/verified (cannot access master tables, wrong keys, etc...)
	''' </summary>
	DBError = 2
	''' <summary>
	'''   Database error, unverified database, please inspect log table (risque of database corruption)
	''' </summary>
	DBWarning = 3
	''' <summary>
	'''   Unverified system state, but database not clearly concerned (eg. session with invalid handle, communication line closed, etc...)
	''' </summary>
	Warning = 4
	''' <summary>
	'''   User or program log of something NOT normal (administrative function, change of privileges, stopping/rebooting server, etc...)
	''' </summary>
	Notification = 5
	''' <summary>
	'''   Information log (starting/stopping process, starting network line, etc...)
	''' </summary>
	Information = 6
	''' <summary>
	'''   Detailed information log
	''' </summary>
	InformationDetail = 7
	''' <summary>
	'''   The client application encountered an error and reports it to the server
	''' </summary>
	ClientAppError = 20
	''' <summary>
	'''   A class frame exception was reported by the client application
	''' </summary>
	ClientBW2Error = 21
	''' <summary>
	'''   The client application signals a user action that may indicate an attempt to crash or hack the application
	''' </summary>
	ClientUserError = 22
	''' <summary>
	'''   The client application encountered a warning and reports it to the server
	''' </summary>
	ClientWarning = 23
	''' <summary>
	'''   The client application reports detailed information
	''' </summary>
	ClientInformation = 24
	''' <summary>
	'''   The client application collects information from the server and reports to the server information, waning or error
	''' </summary>
	ClientInnerError = 25
End Enum

''' <summary>
''' Initialize runs before ClientId, Session and DbContext are set on the request, so it must
''' not read them. Because instances are reused serially, all per-request state must be reset
''' there.
''' </summary>
Public Interface IServerPlugIn

	''' <summary>
	'''		This initialization routine is called by the RPC server request object
	'''		shortly after the request object was initialized by the RPC server core.
	'''		However, the plug-in is called with a RPCRequest object that has not yet
	'''		been set with the requestor ClientId, Session and the DbContext.
	''' <para>
	'''		CYRIVO assumes that the plug-in interface has been defined as serially reusable.
	'''		Plug-in developers are responsible for implementing code that initializes the
	'''		plug-in state as required before making plug-in service requests.
	''' </para>
	''' </summary>
	Sub Initialize(RPCRequest As RPCRequest)


End Interface
