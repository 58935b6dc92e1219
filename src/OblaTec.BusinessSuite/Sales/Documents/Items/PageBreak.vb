' Sales page-break row, taking all behaviour from the shared page-break base.
Namespace Sales.Documents.Items
	Public Class PageBreak
		Inherits SalesPurchaseBase.Documents.Items.PageBreakBase
	End Class
End Namespace
