' Declares OverviewProducts as a BusinessItem subclass with no members of its own.
Namespace Products
	Public Class OverviewProducts
		Inherits OblaTec.BW2Browser.BusinessObjects.BusinessItem
	End Class
End Namespace
