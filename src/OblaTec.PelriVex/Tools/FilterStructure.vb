' Defines byte-sized comparison operators and a friend value type holding one condition: an index,
' an operator, a string value and two flags.
Imports System.Runtime.InteropServices
Namespace Tools
	Public Enum FilterOperator As Byte
		equal = 0
		bigger = 1
		biggerequal = 2
		smaller = 3
		smallerequal = 4
		likebegin = 5
		likemid = 6
		likeend = 7
	End Enum

	''' <summary>
	''' Auto layout lets the runtime reorder fields, so this structure cannot be passed to unmanaged
	''' code that expects a fixed layout.
	''' </summary>
	<StructLayout(LayoutKind.Auto)>
	Friend Structure FilterStructure
		Dim Index As Integer
		Dim [Operator] As FilterOperator
		Dim Value As String
		Dim Complement As Boolean
		Dim UseValueFormat As Boolean
	End Structure

End Namespace
