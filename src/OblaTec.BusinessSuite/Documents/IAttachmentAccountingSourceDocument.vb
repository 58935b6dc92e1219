' An attachment parent that also exposes a summary, a document date and a per-document deletion
' check.
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Documents
    Public Interface IAttachmentAccountingSourceDocument
        Inherits IAttachmentParent

        ReadOnly Property Summary As String
        ReadOnly Property DocumentDate As Date
        Function CanDeleteSourceDocument(ByVal documentID As Long) As Boolean
    End Interface
End Namespace
