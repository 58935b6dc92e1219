' Extension points named for stages of an amounts refresh: before discount lines and before and
' after document totals. Each hook receives a DBScript, a table prefix and a document ID subquery.
Imports OblaTec.BW2Browser.Database

Namespace SalesPurchaseBase.Documents
Public Interface IRefreshAmountsExtension
    Sub BeforeDiscountLines(dbs As DBScript, Prefix As String, DocumentIDSubquery As String)
    Sub BeforeDocumentTotalAmounts(dbs As DBScript, Prefix As String, DocumentIDSubquery As String)
    Sub AfterDocumentTotalAmounts(dbs As DBScript, Prefix As String, DocumentIDSubquery As String)

End Interface
End Namespace
