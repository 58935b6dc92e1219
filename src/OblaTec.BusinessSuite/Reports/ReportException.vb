' Assembly-internal exception type that carries only a message text.
Namespace Reports
    Friend Class ReportException
        Inherits Exception

        Public Sub New(Message As String)
            MyBase.New(Message)
        End Sub

    End Class
End Namespace
