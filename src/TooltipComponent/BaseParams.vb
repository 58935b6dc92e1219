Public Class BaseParams

	Public Padding As System.Windows.Forms.Padding


#Region "Public methods"

	''' <summary>
	''' Tests if two BaseParams objects are equal.
	''' </summary>
	''' <param name="obj"></param>
	''' <returns>Returns True if are equal, False otherwise.</returns>
	Public Overrides Function Equals(obj As Object) As Boolean
		' Compares only Padding; derived Params call this first.
		If obj Is Nothing OrElse Not TypeOf (obj) Is BaseParams Then
			Return False
		Else
			Return Padding.Equals(CType(obj, BaseParams).Padding)
		End If
	End Function
#End Region

End Class
