' Three ways to reach a target, numbered from 1, so a default zero matches no member.
Namespace Tools.OfficeIntegration
	Public Enum AccessMethod
		Open = 1
		CreateOrOpen = 2
		CreateOrOverride = 3
	End Enum
End Namespace
