' Presents a sales document through the accounting-source-document interface used for attachments.
' It copies the document's date and number when constructed, so later reads do not touch the
' document properties again. Deletion checks are passed back to the document itself.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BusinessSuite.Documents

Namespace SalesPurchaseBase.Documents
    Public Class SalesDocumentSourceDocumentItem
        Inherits AttachmentParent
        Implements IAttachmentAccountingSourceDocument

        Private _DocumentDate As Date
        Private _Summary As String

        Public Sub New(biDoc As DocumentBase)
            MyBase.New(biDoc)
            _DocumentDate = biDoc.Properties("SalesDocument_Date").ValueAsDateTime
            ' The number is read as a 32-bit integer and turned into text, so 1042 becomes "1042"
            ' with no leading zeros or prefix.
            _Summary = biDoc.Properties("SalesDocument_Number").ValueAsInt32.ToString()
        End Sub

        Public ReadOnly Property DocumentDate As Date Implements IAttachmentAccountingSourceDocument.DocumentDate
            Get
                Return _DocumentDate
            End Get
        End Property

        Public ReadOnly Property Summary As String Implements IAttachmentAccountingSourceDocument.Summary
            Get
                Return _Summary
            End Get
        End Property

        ''' <summary>
        ''' Returns False when the inherited BusinessItem is missing or is not a DocumentBase;
        ''' otherwise DocumentBase.CanDeleteSourceDocument makes the decision.
        ''' </summary>
        Public Function CanDeleteSourceDocument(documentID As Long) As Boolean Implements IAttachmentAccountingSourceDocument.CanDeleteSourceDocument
            If BusinessItem Is Nothing Then
                Return False
            Else
                Dim d As DocumentBase = TryCast(BusinessItem, DocumentBase)
                If d Is Nothing Then Return False
                Return d.CanDeleteSourceDocument(documentID)
            End If
        End Function

    End Class

End Namespace
