' Purchase text line, with all behaviour inherited from TextBase.
Namespace Purchase.Documents.Items
Public Class Text
    Inherits SalesPurchaseBase.Documents.Items.TextBase
End Class
End Namespace
