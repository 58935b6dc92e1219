' Purchase sum line, with all behaviour inherited from SumBase.
Namespace Purchase.Documents.Items
Public Class Sum
    Inherits SalesPurchaseBase.Documents.Items.SumBase
End Class
End Namespace
