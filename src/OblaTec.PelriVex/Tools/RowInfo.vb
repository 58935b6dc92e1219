' Friend per-row value type that holds only a selection flag.
Imports System.Runtime.InteropServices
Namespace Tools
	<StructLayout(LayoutKind.Auto)>
	Friend Structure RowInfo
		Dim Selected As Boolean
	End Structure

End Namespace
