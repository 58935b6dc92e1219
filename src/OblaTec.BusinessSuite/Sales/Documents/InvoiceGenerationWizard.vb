' Runs an invoice-generating action as a background process of the parent business item.
' ExecuteWithProgressItem opens a process titled GenerateInvoices that stays open after it
' completes. It then hands the action the process's cancellation token and its OnProgressChanged
' method as the progress callback.
Imports System.Threading
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports Nortavex.BW2Client.Extensions
Imports Nortavex.BW2Client.Extensions.BusinessItemExtensions
Imports OblaTec.BW2Browser.Database
Imports Nortavex

Namespace Sales.Documents
    Public Class InvoiceGenerationWizard
        Protected Shared ts As New System.Diagnostics.TraceSource("Business.Logistics")
        Private _Parent As BusinessItem
        Protected ReadOnly Property Portal As Portal
            Get
                ' Portal is read through the parent on every access rather than stored.
                Return Parent.Portal
            End Get
        End Property
        Protected ReadOnly Property Parent As BusinessItem
            Get
                Return _Parent
            End Get
        End Property

        Public Sub New(ByVal parent As BusinessItem)
            _Parent = parent
        End Sub

        ''' <summary>
        ''' The action receives the process's cancellation token and a delegate that forwards
        ''' ProgressEventArgs to the process.
        ''' </summary>
        Protected Sub ExecuteWithProgressItem(ByVal generateAction As Action(Of CancellationToken, Action(Of ProgressEventArgs)))
            Parent.ExecuteAsBackgroundProcess(New BackgroundProcessSettings() With {.KeepOpenOptions = BackgroundProcessKeepOpenOptions.KeepOpenCompleted, .Title = "GenerateInvoices"}, Sub(backgroundProcess As IBackgroundProcess)
                                                                                                                                                                     generateAction.Invoke(backgroundProcess.CancellationToken, AddressOf backgroundProcess.OnProgressChanged)
                                                                                                                                                                 End Sub)
        End Sub
    End Class
End Namespace
