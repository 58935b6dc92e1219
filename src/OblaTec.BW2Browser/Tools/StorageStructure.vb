' Groups one array per primitive type, plus a Byte array named IsTranslated; each array is Nothing
' until assigned.
Namespace Tools
	Friend Structure StorageStructure
		Public IsTranslated() As Byte
		Public Longs() As Long
		Public Integers() As Integer
		Public Shorts() As Short
		Public Bytes() As Byte
		Public Booleans() As Boolean
		Public Doubles() As Double
		Public Decimals() As Decimal
		Public Dates() As Date
		Public Strings() As String
		''' <summary>
		''' Elements are typed Object, so readers must cast them.
		''' </summary>
		Public ByteArrays() As Object
	End Structure
End Namespace
