' Three states for a compared sequence, numbered by default as Deleted = 0, Inserted = 1 and
' NoChange = 2.
Namespace Tools.HTMLComparer
	Friend Enum SequenceStatus
		Deleted
		Inserted
		NoChange
	End Enum
End Namespace
