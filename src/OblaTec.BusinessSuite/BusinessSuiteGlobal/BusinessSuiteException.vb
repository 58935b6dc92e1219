' Suite exception that hands a message and optional inner exception straight to BW2Exception.
Imports OblaTec.BW2Global

Namespace BusinessSuiteGlobal

	Public Class BusinessSuiteException
		Inherits BW2Exception

		Public Sub New(ByVal name As String)
			MyBase.New(name)
		End Sub

		Public Sub New(ByVal name As String, ByVal ex As Exception)
			MyBase.New(name, ex)
		End Sub


	End Class
End Namespace
