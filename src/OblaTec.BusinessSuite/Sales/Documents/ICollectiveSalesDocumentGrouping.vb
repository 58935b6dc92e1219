' Groups a set of sales document IDs into collective sales document data records.
Imports System.Collections.Generic
Imports OblaTec.BusinessSuite.Sales.Documents


Namespace Sales.Documents
    Public Interface ICollectiveSalesDocumentGrouping
        Function GroupSalesDocument(ByVal salesDocumentIds() As Long) As IEnumerable(Of CollectiveSalesDocumentData)
    End Interface
End Namespace
