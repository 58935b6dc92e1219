' Collects the file paths of invoice previews. When a new invoice is saved, the first collected
' file is attached to it. On disposal, the collected files that lie under the portal's temp path
' are deleted.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports Nortavex
Imports Nortavex.Business.CRM.Documents
Imports System.IO

Namespace Purchase.Documents
    Public Class InvoicePreviewFileStorage
        Implements IInvoicePreviewFileStorage

        Protected ReadOnly filenames As List(Of String)
        Protected ReadOnly documentService As IDocumentService = ContainerFactory.GetItem(Of IDocumentService)(Nothing)
        Protected ReadOnly portal As Portal

        Public Sub New(portal As Portal)
            Me.portal = portal
            filenames = New List(Of String)
            documentService = ContainerFactory.GetItem(Of IDocumentService)(Nothing)
        End Sub

        Public Sub AddFile(fileName As String) Implements IInvoicePreviewFileStorage.AddFile
            filenames.Add(fileName)
        End Sub


        Public Overridable Sub SaveToDBScript(dbs As OblaTec.BW2Browser.Database.DBScript, invoice As Invoice) Implements IInvoicePreviewFileStorage.SaveToDBScript
            ' Only an invoice whose ID is still 0 gets the attachment. It is linked through a
            ' ResolveID of the invoice's UniqueId, and only the first added file is used.
            If invoice.ID = 0 Then
                If filenames.Any() Then
                    ' set invoice PDF as attachment of the invoice itself
                    documentService.CreateAttachment(dbs, New ResolveID(invoice.UniqueId), filenames.First(), 0, Nothing, Nothing, False, invoice)
                End If
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each filename As String In filenames
                Try
                    ' The prefix test ignores case. Files elsewhere stay on disk, and a failed
                    ' delete is ignored so the remaining files are still processed.
                    If filename.StartsWith(portal.TempPath, StringComparison.InvariantCultureIgnoreCase) Then
                        File.Delete(filename)
                    End If
                Catch ex As Exception
                    'do nothing
                End Try
            Next
        End Sub
    End Class
End Namespace
