Namespace Global.OblaTec.BW2Global
''' <summary>
''' The portal server no longer knows the session ("Session expired"): the client has to log in
''' again.
''' </summary>
<Serializable()>
Public Class SessionException
    Inherits PelriVexException

    Public Sub New(ByVal message As String, ByVal mark As Object)
        MyBase.New(message, mark)
    End Sub

    Protected Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class
End Namespace
