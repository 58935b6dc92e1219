''' <summary>
''' A server plug-in of which one instance per object id serves every remote procedure call, instead
''' of a new instance for each call.
''' </summary>
Public Interface ISingletonServerPlugIn
End Interface
