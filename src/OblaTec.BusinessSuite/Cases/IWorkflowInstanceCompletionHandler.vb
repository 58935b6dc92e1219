' Disposable handler that receives workflow completion events through InstanceCompleted and waits
' for completion, given whether a workflow is running.
Imports Nortavex.Workflows
Imports OblaTec.BW2Browser.Forms

Namespace Cases
    Public Interface IWorkflowInstanceCompletionHandler
        Inherits IDisposable

        Sub InstanceCompleted(sender As Object, args As OperationIsCompletedEventArgs)
        Sub WaitForWorkflowCompletion(workflowExecuting As Boolean)
    End Interface
End Namespace
