' Public sort modes; asString, asNumber and asDate implicitly take 1, 2 and 3.
Namespace Tools

	Public Enum SortAsDataTypes As Integer
		asNormal = 0
		asString
		asNumber
		asDate
	End Enum

End Namespace
