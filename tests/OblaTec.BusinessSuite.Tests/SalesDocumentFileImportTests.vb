Imports System.Reflection
Imports OblaTec.BusinessSuite.Interfaces.BELLERO.FromFile

''' <summary>
''' The file import of sales documents: a position row of a file with a total price column gets
''' that total as its price for its own quantity, so the unit price is the total over the quantity.
''' </summary>
Public Class SalesDocumentFileImportTests

    <Fact>
    Public Sub AFractionalQuantityIsThePriceBasisOfTheTotal()
        LoggedInPortal.Begin()
        ' The identifier object the import's group helper reads its identifiers of.
        LoggedInPortal.Known("bb649cc9-0a13-4a78-9b3d-f13a2aff8e5b", 5001)
        Dim flags = BindingFlags.NonPublic Or BindingFlags.Instance
        Dim import As New ImportSalesDocOrders(LoggedInPortal.OpenedItem(1, 0))
        ' As OnImportData starts the log and reads a header whose first column is the total price.
        GetType(OblaTec.BusinessSuite.Interfaces.BELLERO.ImportBase).GetField("m_LogText", flags).SetValue(import, New Text.StringBuilder())
        GetType(ImportSalesDocumentsBase).GetField("m_HasTotalPrizeColumn", flags).SetValue(import, True)
        CType(GetType(ImportSalesDocumentsBase).GetField("m_Columns", flags).GetValue(import), Hashtable)("SalesDocument_AmountTotal") = 0
        ' A position of 2.5 units with a total of 100.
        Dim position = LoggedInPortal.OpenedItem(2, 0, "SalesDocumentItem_Quantity", 2.5D, "SalesDocumentItem_PrizeDimension", 1D, "SalesDocumentItem_Prize", 0D)
        GetType(ImportSalesDocumentsBase).GetMethod("UpdateItem", flags).Invoke(import, {New Hashtable(), New String() {"100"}, position, "100"})
        Assert.Equal({2.5D, 100D}, {CDec(position.Properties("SalesDocumentItem_PrizeDimension").Value), CDec(position.Properties("SalesDocumentItem_Prize").Value)})
    End Sub
End Class
