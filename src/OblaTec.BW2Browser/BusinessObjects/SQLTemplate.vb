' Flags the controls bound to TextElement_Text and TextElement_Text01 through TextElement_Text03
' as holding SQL, after the base layout has run.
Namespace BusinessObjects
Public Class SQLTemplate
	Inherits OverridableBusinessItem

	Protected Overrides Sub OnLayout()
		MyBase.OnLayout()
		Try
			For Each ctl As Forms.Control In Properties("TextElement_Text").GetControls()
				If TypeOf ctl Is Forms.Control Then
					ctl.ContainsSQL = True
				End If
			Next
			' Format(I, "00") pads to two digits, giving 01, 02 and 03; any exception ends the
			' marking at that point and is ignored.
			For I As Integer = 1 To 3
				For Each ctl As Forms.Control In Properties("TextElement_Text" & Format(I, "00")).GetControls()
					If TypeOf ctl Is Forms.Control Then
						ctl.ContainsSQL = True
					End If
				Next
			Next
		Catch ex As Exception
		End Try
	End Sub

End Class
End Namespace
