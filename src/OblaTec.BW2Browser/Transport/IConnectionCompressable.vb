' Lets an implementing connection report whether its data must be compressed.
Namespace Transport
	Public Interface IConnectionCompressable
		ReadOnly Property MustCompress As Boolean
	End Interface
End Namespace
