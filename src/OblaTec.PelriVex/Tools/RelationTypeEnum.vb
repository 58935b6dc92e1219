' Friend enumeration where none is zero and Translate implicitly takes 1.
Namespace Tools

	Friend Enum RelationTypeEnum As Integer
		none = 0
		Translate
	End Enum

End Namespace
