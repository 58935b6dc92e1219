' Creates one collective invoice per group of delivery notes. For each group that has sources, a
' fresh conversion writes into its own DB script inside one transaction. The script is executed
' before moving to the next group, so each group commits on its own. Progress is counted in source
' documents over all groups. Cancellation is checked only after a group has been executed and
' reported, so a group that has started always finishes.
Imports OblaTec.BW2Browser.Database
Imports Nortavex
Namespace Sales.Documents
    Public Class DeliveryNoteCollectiveInvoiceGenerator
        Protected Shared ts As New TraceSource("Business.Logistics")
        Protected ReadOnly Property Portal As BW2Browser.Portal
            Get
                Return BW2Browser.Portal.CurrentInstance
            End Get
        End Property

        Public Sub Generate(groups As IEnumerable(Of CollectiveSalesDocumentData), cancellationToken As Threading.CancellationToken, progressChange As Action(Of ProgressEventArgs))
            If groups.Any() Then
                Dim progressDone = 0
                ' The total progress units equal the number of source documents in all groups
                ' together.
                Dim progressTotal = groups.Sum(Function(x) x.Count)
                ts.TraceEvent(TraceEventType.Information, 0, "Creating {0} collective invoices from {1} delivery notes....", groups.Count(), progressTotal)
                For Each gr In groups
                    If gr.SourceDocuments.Any() Then
                        ' A new conversion is created for each group through the overridable
                        ' GetConversion, always passing 0.
                        Dim conversion = GetConversion(0)
                        Dim totalLineCount = gr.SourceDocuments.Sum(Function(x) x.LineCount)
                        ts.TraceEvent(TraceEventType.Verbose, 0, "Total number of lines in invoice generated from {0} delivery notes is {1}",
                                      gr.SourceDocuments.Count(), totalLineCount)
                        Using dbs = Portal.CreateDBScript()
                            dbs.AddBeginTransaction()
                            dbs.AddCommitAllTransactionsOnExecute()
                            ' Large invoices run on the server, and the existing Timeout grows by
                            ' 500 for every line above 50; for example, 80 lines add 15000.
                            If totalLineCount > 50 Then
                                dbs.ExecuteOnServer = True
                                dbs.Timeout += (totalLineCount - 50) * 500
                            End If
                            ' Maps the conversion's fractional progress onto this group's share,
                            ' capped at the group size: with 10 done, a group of 4 and Percent
                            ' 0.5, it reports 12.
                            Dim handler As EventHandler(Of ProgressEventArgs) = Sub(sender, e) progressChange(New ProgressEventArgs(progressDone + Math.Min(CInt(e.Percent * gr.Count), gr.Count), progressTotal, String.Empty))
                            AddHandler conversion.ProgressChanged, handler
                            Try
                                conversion.ConvertDocumentsToDbs(gr.SourceDocuments.Select(Function(x) x.Id), Nothing, Nothing, dbs)
                            Finally
                                RemoveHandler conversion.ProgressChanged, handler
                            End Try
                            dbs.Execute()
                        End Using
                        progressDone += gr.Count
                        Dim progressCaption = String.Format("{0} / {1}", progressDone, progressTotal)
                        progressChange(New ProgressEventArgs(progressDone, progressTotal, progressCaption))
                        ' Checked only after the group is committed and reported.
                        If cancellationToken.IsCancellationRequested Then
                            Return
                        End If
                    End If
                Next
            End If
        End Sub

        Protected Overridable Function GetConversion(invoicingAccountId As Long) As DeliveryNotesToCollectiveInvoiceConversion
            Return New DeliveryNotesToCollectiveInvoiceConversion(Portal)
        End Function
    End Class

End Namespace
