Imports OblaTec.BusinessSuite.SalesPurchaseBase

''' <summary>
''' A sales or purchase document's short code picks its settings columns (Account_Sales_Offer_Report_ID,
''' Company_Purchase_Invoice_Report_ID, ...): SalesPurchaseDocuments.DocumentCode.
''' </summary>
Public Class DocumentCodeTests

    <Fact>
    Public Sub EachDocumentKindGetsItsCode()
        Assert.Equal("Offer", SalesPurchaseDocuments.DocumentCode("eb55afa4-b8e9-4e7f-904a-01f8ed52baed"))
        Assert.Equal("CreditNote", SalesPurchaseDocuments.DocumentCode("f7bb890d-c2eb-4867-8e9f-09c36a11419e"))
        Assert.Equal("Order", SalesPurchaseDocuments.DocumentCode("21fdb334-c54e-4728-8d08-e2ae00d24156"))
        Assert.Equal("Invoice", SalesPurchaseDocuments.DocumentCode("342d83f4-b83c-4b0b-8815-5088b192b7e2"))
    End Sub
End Class
