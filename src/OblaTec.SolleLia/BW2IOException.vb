Namespace Global.OblaTec.BW2Global
''' <summary>
''' Reading or writing failed: the connection to the portal server or a file. The caller may try
''' again.
''' </summary>
<Serializable()>
Public Class BW2IOException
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
