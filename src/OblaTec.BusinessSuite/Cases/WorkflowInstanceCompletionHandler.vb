' Waits for a workflow instance started for a support request to finish, either in GUI mode or in
' service mode. WorkflowInstanceCompletionHandler picks the implementation from
' Application.Interactive and forwards every call to it. The expected order is
' WaitForWorkflowCompletion, then InstanceCompleted from the workflow callback, then Dispose. The
' interactive variant blocks in a modal form that receives the completion. The service variant
' blocks on a wait handle for up to 5 seconds and then rethrows any exception the workflow
' reported.
Imports System
Imports System.Diagnostics
Imports System.Threading
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BusinessSuite.Cases
Imports System.ComponentModel
Imports Nortavex.Diagnostics.Extensions

Namespace Cases
    
    Public Class WorkflowInstanceCompletionHandler
        Implements IWorkflowInstanceCompletionHandler
        
        ''' <summary>
        ''' Chosen once in the constructor and never changed afterwards.
        ''' </summary>
        Private handler As IWorkflowInstanceCompletionHandler
        
        Public Sub New(ByVal biSupportRequest As OblaTec.BW2Browser.BusinessObjects.BusinessItem)
            If biSupportRequest.Application.Interactive Then
                handler = New InteractiveWorkflowInstanceCompletionHandler(biSupportRequest)
            Else
                handler = New ServiceWorkflowInstanceCompletionHandler
            End If
        End Sub
        
        Public Sub InstanceCompleted(ByVal sender As Object, ByVal args As OblaTec.BW2Browser.Forms.OperationIsCompletedEventArgs) Implements IWorkflowInstanceCompletionHandler.InstanceCompleted
            handler.InstanceCompleted(sender, args)
        End Sub
        
        Public Sub WaitForWorkflowCompletion(ByVal workflowExecuting As Boolean) Implements IWorkflowInstanceCompletionHandler.WaitForWorkflowCompletion
            handler.WaitForWorkflowCompletion(workflowExecuting)
        End Sub
        
        Public Sub Dispose() Implements IWorkflowInstanceCompletionHandler.Dispose
            handler.Dispose
        End Sub
    End Class
    
    ''' <summary>
    ''' Waits for the instance to complete, using a modal form, and BusinessItem.Host to show it.
    ''' Designed for use in GUI mode. 
    ''' </summary>
    Public Class InteractiveWorkflowInstanceCompletionHandler
        Implements IWorkflowInstanceCompletionHandler
        
        ''' <summary>
        ''' The form exists only while a wait is in progress. A completion that arrives before it is
        ''' created is ignored.
        ''' </summary>
        Private waitModalForm As ModalForm
        
        Private ReadOnly biSupportRequest As OblaTec.BW2Browser.BusinessObjects.BusinessItem
        
        Public Sub New(ByVal m_biSupportRequest As OblaTec.BW2Browser.BusinessObjects.BusinessItem)
            MyBase.New
            biSupportRequest = m_biSupportRequest
        End Sub
        
        Public Sub InstanceCompleted(ByVal sender As Object, ByVal args As OblaTec.BW2Browser.Forms.OperationIsCompletedEventArgs) Implements IWorkflowInstanceCompletionHandler.InstanceCompleted
            If waitModalForm IsNot Nothing Then
                waitModalForm.InstanceCompletedHandler(sender, args)
            End If
        End Sub
        
        Public Sub WaitForWorkflowCompletion(ByVal workflowExecuting As Boolean) Implements IWorkflowInstanceCompletionHandler.WaitForWorkflowCompletion
            If workflowExecuting Then
                waitModalForm = New OblaTec.BW2Browser.Forms.ModalForm
                If (biSupportRequest.Host Is Nothing) Then
                    ' ShowDialog blocks until the form closes. When a host exists, the host's form
                    ' is the owner.
                    waitModalForm.ShowDialog()
                Else
                    waitModalForm.ShowDialog(biSupportRequest.Host.GetForm)
                End If
            End If
        End Sub
        
        Public Sub Dispose() Implements IWorkflowInstanceCompletionHandler.Dispose
            If (waitModalForm IsNot Nothing) Then
                waitModalForm.Dispose
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' The most simplest implementation of the interface without any user interaction.
    ''' Designed for service mode usage.
    ''' </summary>
    Public Class ServiceWorkflowInstanceCompletionHandler
        Implements IWorkflowInstanceCompletionHandler
        
        Private Const MaxWaitTimeInMilliseconds As Integer = 5000
        
        Private Shared ReadOnly Trace As TraceSource = New TraceSource("Portal.Workflows")
        
        ''' <summary>
        ''' Cancelling the token serves as a one-time completion signal. Cancel sets its WaitHandle,
        ''' which releases WaitOne.
        ''' </summary>
        Private cancellationTokenSource As CancellationTokenSource = New CancellationTokenSource
        
        Private exception As Exception
        
        Public Sub InstanceCompleted(ByVal sender As Object, ByVal args As OblaTec.BW2Browser.Forms.OperationIsCompletedEventArgs) Implements IWorkflowInstanceCompletionHandler.InstanceCompleted
            ' The exception is stored before the signal, so the waiting thread sees it once it
            ' wakes up.
            exception = args.Exception
            Try
                cancellationTokenSource.Cancel
            Catch ex As ObjectDisposedException
                ' A completion after a timed-out wait and Dispose has nobody left to release.
            End Try
        End Sub
        
        Public Sub WaitForWorkflowCompletion(ByVal workflowExecuting As Boolean) Implements IWorkflowInstanceCompletionHandler.WaitForWorkflowCompletion
            If workflowExecuting Then
                Try 
                    ' If the completion came before this call, the handle is already set and
                    ' WaitOne returns at once. A timeout only logs a warning, and the stored
                    ' exception is still checked below.
                    If Not cancellationTokenSource.Token.WaitHandle.WaitOne(MaxWaitTimeInMilliseconds) Then
                        Trace.Warning1("Waiting for workflow completion timed out")
                    End If
                Catch ex As Exception
                    Trace.Error1(ex, "Waiting for workflow completion failed")
                End Try
                
                If exception IsNot Nothing Then
                    ' An exception reported by the workflow is raised on the waiting thread,
                    ' including after a timeout if it arrived late.
                    Throw exception
                End If
            End If
        End Sub
        
        ''' <summary>
        ''' Releases the cancellation source and its wait handle.
        ''' </summary>
        Public Sub Dispose() Implements IWorkflowInstanceCompletionHandler.Dispose
            ' A later InstanceCompleted then makes Cancel throw ObjectDisposedException, which is
            ' caught there.
            cancellationTokenSource.Dispose
        End Sub
    End Class
End Namespace
