' Relation kinds in which none = 0 is the value a new field holds.
Namespace Tools
	Friend Enum RelationTypeEnum
		none = 0
		Translate = 1
	End Enum
End Namespace
