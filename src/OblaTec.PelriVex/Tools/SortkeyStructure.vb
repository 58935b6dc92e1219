' Friend value type for one sort key; a default instance has Desc False and asNormal.
Imports System.Runtime.InteropServices

Namespace Tools

	<StructLayout(LayoutKind.Auto)>
	Friend Structure SortkeyStructure
		Dim Index As Integer
		Dim Desc As Boolean
		Public SortByDatatype As SortAsDataTypes
	End Structure

End Namespace
