Namespace Global.OblaTec.BW2Global
''' <summary>
''' The base of a user's session with a server.
''' </summary>
Public Class Session
End Class
End Namespace
