' Supplies comparison and equality for composite keys held as Object arrays. MultiKeyComparer
' orders them element by element, and the first unequal element decides. MultiKeyHashCodeProvider
' matches them element-wise and hashes them by combining every element's hash.
Namespace Tools

	Public Class MultiKeyComparer
		Implements IComparer

		Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
			Return Compare(CType(x, Object()), CType(y, Object()))
		End Function

		Public Shared Function Compare(ByVal [keys]() As Object, ByVal [otherkeys]() As Object) As Integer
			' Walks the length of keys, so otherkeys needs at least as many elements. For {"A", 5}
			' against {"A", 7}, the strings tie at 0 and then 5 < 7 gives -1.
			For colix As Integer = 0 To [keys].GetUpperBound(0)
				Dim k As Object = [keys]([colix])
				Dim ret As Integer = 0
				If TypeOf k Is String Then
					ret = String.Compare(k, [otherkeys]([colix]))
				ElseIf TypeOf k Is Long OrElse TypeOf k Is Integer Then
					Dim x As Long = k
					Dim y As Long = [otherkeys]([colix])
					If x < y Then
						ret = -1
					ElseIf x > y Then
						ret = 1
					Else
						ret = 0
					End If
				ElseIf IsNumeric(k) Then
					ret = Decimal.Compare(k, [otherkeys]([colix]))
				ElseIf IsDate(k) Then
					ret = Date.Compare(k, [otherkeys]([colix]))
				Else
					Throw New NotImplementedException("Type not supported: " & k.GetType().Name)
				End If
				If ret <> 0 Then Return ret
			Next
			Return 0
		End Function

	End Class

	Public Class MultiKeyHashCodeProvider
		Implements IEqualityComparer

		Public Function Equals1(ByVal x As Object, ByVal y As Object) As Boolean Implements System.Collections.IEqualityComparer.Equals
			If x Is y Then Return True
			If x Is Nothing OrElse y Is Nothing Then Return False
			' After the reference and Equals checks, two Object arrays of equal length are equal
			' when every pair of elements is equal by Object.Equals.
			If x.Equals(y) Then Return True
			Dim a() As Object = TryCast(x, Object())
			Dim b() As Object = TryCast(y, Object())
			If a Is Nothing OrElse b Is Nothing OrElse a.Length <> b.Length Then Return False
			For i As Integer = 0 To a.GetUpperBound(0)
				If Not Object.Equals(a(i), b(i)) Then Return False
			Next
			Return True
		End Function

		Public Function GetHashCode1(ByVal obj As Object) As Integer Implements System.Collections.IEqualityComparer.GetHashCode
			Dim ar() As Object = obj
			Dim ret As Integer = 0
			For i As Integer = 0 To ar.GetUpperBound(0)
				' XOR of element hashes ignores order, so {1, 2} and {2, 1} hash alike; a Nothing
				' element raises NullReferenceException.
				ret = ret Xor ar(i).GetHashCode()
			Next
			Return ret
		End Function

	End Class

End Namespace
