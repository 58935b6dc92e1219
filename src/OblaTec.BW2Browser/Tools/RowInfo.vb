' Carries one row's selection flag, which starts False in a new instance.
Namespace Tools
	Friend Structure RowInfo
		Public Selected As Boolean
	End Structure
End Namespace
