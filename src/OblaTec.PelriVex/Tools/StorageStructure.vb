Imports System.Runtime.InteropServices

Namespace Tools

	''' <summary>
	''' All arrays are Nothing in a new structure and must be allocated before any element is
	''' written.
	''' </summary>
	<StructLayout(LayoutKind.Auto)>
	Friend Structure StorageStructure
		Dim IsTranslated() As Byte    ' non-zero value is used only for translated field, and is the only length info for variable length fields
		Dim Longs() As Long
		Dim Integers() As Integer
		Dim Shorts() As Short
		Dim Bytes() As Byte
		Dim Booleans() As Boolean
		Dim Doubles() As Double
		Dim Decimals() As Decimal
		Dim Dates() As Date
		Dim Strings() As String
		Dim ByteArrays() As Object
	End Structure
End Namespace
