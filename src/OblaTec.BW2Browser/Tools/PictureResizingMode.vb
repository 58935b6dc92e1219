' Two resize modes stored as a Byte, with ResizeToTarget as the zero default.
Namespace Tools
	Public Enum PictureResizingMode As Byte
		ResizeToTarget = 0
		ShrinkToTarget = 1
	End Enum
End Namespace
