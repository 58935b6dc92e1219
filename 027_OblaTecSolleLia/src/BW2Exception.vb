Namespace Global.OblaTec.BW2Global
''' <summary>
''' The base exception of the framework: raised for errors of the portal, the transport and the
''' business objects, and the base class of their more specific exceptions.
''' </summary>
<Serializable()>
Public Class BW2Exception
    Inherits Exception

    Public Sub New()
    End Sub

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
