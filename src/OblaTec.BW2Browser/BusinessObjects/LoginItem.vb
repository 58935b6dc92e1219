Namespace BusinessObjects
	''' <summary>Represents a login item</summary>
	Public Class LoginItem
		Inherits BusinessItem
		''' <summary>Initializes a new instance of the LoginItem class</summary>
		''' <param name="App">Application</param>
		Friend Sub New(App As Application)
			' The login item is bound to the portal of the given application.
			MyBase.New(New BusinessItemConstructor(App.Portal))
		End Sub
	End Class
End Namespace
