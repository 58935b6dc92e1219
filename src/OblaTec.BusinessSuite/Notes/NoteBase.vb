' Common base for note types, adding nothing to BusinessSuiteBase.
Namespace Notes
	Public Class NoteBase
		Inherits BusinessSuiteBase
	End Class
End Namespace
