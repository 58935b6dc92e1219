' Declares an abstract page-break document item with only a protected constructor.
Namespace SalesPurchaseBase.Documents.Items
Public MustInherit Class PageBreakBase
    Inherits DocumentItemBase

    Protected Sub New()
    End Sub

End Class
End Namespace
