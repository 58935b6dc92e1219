Namespace Global.OblaTec.BW2Global
''' <summary>
''' Raised when a user, session or licence is not allowed to do what was asked.
''' </summary>
<Serializable()>
Public Class BW2SecurityException
    Inherits BW2Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Protected Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class
End Namespace
