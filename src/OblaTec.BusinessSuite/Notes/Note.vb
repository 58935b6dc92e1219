' Concrete note type with no behaviour beyond NoteBase.
Namespace Notes
	Public Class Note
		Inherits NoteBase
	End Class
End Namespace
