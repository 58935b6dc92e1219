' Lets an implementer expose its isolation level as a writable string.
Imports System.Data

Namespace Transactions
	Public Interface IIsolationLevelSupport
		Property IsolationLevel As String

	End Interface
End Namespace
