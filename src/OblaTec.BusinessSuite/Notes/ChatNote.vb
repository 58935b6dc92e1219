' Chat note whose item link and text become read-only once saved.
Namespace Notes
	Public Class ChatNote
		Inherits NoteBase

		Protected Overrides Sub OnLayout()
			MyBase.OnLayout()
			If ID <> 0 Then
				Properties("Note_Item_ID").ReadOnly = True
				Properties("Note_Text").ReadOnly = True
			End If
		End Sub

	End Class
End Namespace
