' Groups the selected delivery notes and asks the user to confirm, showing the number of notes and
' the number of invoices. Only on Yes does it run the generator under ExecuteWithProgressItem,
' passing that method's cancellation token and progress callback through to it.
Namespace Sales.Documents
    Public Class DeliveryNoteInvoiceGenerationWizard
        Inherits InvoiceGenerationWizard

        Public Sub New(parent As BW2Browser.BusinessObjects.BusinessItem)
            MyBase.New(parent)
        End Sub

        Public Sub GenerateWithProgressItem(salesDocumentIds() As Long, grouping As ICollectiveSalesDocumentGrouping, generator As DeliveryNoteCollectiveInvoiceGenerator)
            'First, query documents ordered on grouping critera.
            Dim groups = grouping.GroupSalesDocument(salesDocumentIds)

            ' In the confirmation caption, {0} is the total number of source documents and {1} the
            ' number of groups; answering No generates nothing.
            If Parent.MsgBox(String.Format(Parent.GetCaptionByKey("ConfirmCollectiveInvoiceGenerationQuestion"), groups.Sum(Function(x) x.Count), groups.Count()), "Prime", BW2Browser.Forms.MessageBoxStyle.Question, BW2Browser.Forms.MessageBoxButtonStyle.YesNo) = BW2Browser.Forms.MessageBoxButton.YES Then
                ExecuteWithProgressItem(Sub(cancellationToken, progressChange) generator.Generate(groups, cancellationToken, progressChange))
            End If
        End Sub
    End Class


End Namespace
