' Declares an empty class deriving from BusinessSuiteBase, adding no members.
Namespace Interfaces

	Public Class MobileSync
		Inherits BusinessSuiteBase

#Region " Constructors "


#End Region

	End Class

End Namespace
