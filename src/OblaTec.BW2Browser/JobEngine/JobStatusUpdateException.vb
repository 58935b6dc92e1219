' Signals a failed job status update, keeping the underlying error as the inner exception.
Namespace JobEngine
    Public Class JobStatusUpdateException
        Inherits Exception

        Public Sub New(ByVal innerException As Exception)
            MyBase.New("Job status update failed", innerException)
        End Sub

    End Class
End Namespace
