' Names the data type a sort key is read as, with asNormal = 0 as the default.
Namespace Tools
	Public Enum SortAsDataTypes
		asNormal = 0
		asString = 1
		asNumber = 2
		asDate = 3
	End Enum
End Namespace
