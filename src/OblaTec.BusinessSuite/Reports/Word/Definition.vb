' Definition adds nothing to DefinitionBase and inherits its behaviour unchanged.
Namespace Reports.Word


    Public Class Definition
		Inherits DefinitionBase

	End Class


End Namespace
