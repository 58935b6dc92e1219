' Turns an invoice into a credit note. One extra after-create handler copies the debtor relation
' and sets the due date, and the base item-import step is replaced by an empty override.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents
Imports Nortavex.Business

Namespace Sales.Documents
    Public Class InvoiceToCreditNoteConversion

        Inherits SalesDocumentConversion

        Public Sub New(Application As Application, Portal As Portal, aSourceDocumentBoGuid As String, aTargetDocumentBoGuid As String)
            MyBase.New(Application, Portal, aSourceDocumentBoGuid, aTargetDocumentBoGuid)
        End Sub

        Protected Overrides Sub AddDefaultHandlers()
            MyBase.AddDefaultHandlers()
            AddHandler AfterCreateDocumentDelegate, AddressOf AfterDocumentCopy_TargetCreditNote
        End Sub

        Protected Overrides Sub RemoveDefaultHandlers()
            RemoveHandler AfterCreateDocumentDelegate, AddressOf AfterDocumentCopy_TargetCreditNote
            MyBase.RemoveDefaultHandlers()
        End Sub

        Protected Overloads Sub AfterDocumentCopy_TargetCreditNote(tbi As BusinessItem, sbi As BusinessItem)
            ' The debtor relation is carried over only when the invoice's status ID differs from
            ' the item ID resolved from this GUID. The CType below throws if the target is not a
            ' CreditNote.
            If CLng(sbi.Properties("SalesDocument_Status_Dimension_ID").Value) <> portal.GetItemIDbyGUID("b255a3d1-216c-43ec-9466-9b1942cd32de") Then 'Bezahlt
                tbi.Properties("SalesDocument_DebtorRelationGuid").ManagedValue = sbi.Properties("SalesDocument_DebtorRelationGuid").Value
            End If
            CType(tbi, CreditNote).SetDateDue()
        End Sub

        ''' <summary>
        ''' An empty body means no base import processing runs for credit-note lines.
        ''' </summary>
        Protected Overrides Sub OnAfterDocumentItemImport(tbi As BusinessItem, sbi As BusinessItem, iti As Portal.ItemTranslatorInfo, dbs As OblaTec.BW2Browser.Database.DBScript)
        End Sub
    End Class
End Namespace
