' Gives a new dictionary a translation code built from its GUID, and keeps a combined language
' code in step with the dictionary's two language codes.
Namespace BusinessObjects
Public Class SpellCheckerDictionary
	Inherits BusinessItem

	Protected Overrides Sub OnCreate()
		MyBase.OnCreate()
		If ID = 0 Then
			Properties("Translation_Code").ManagedValue = "SpellCheckerDictionary_" & GUID
		End If
	End Sub

	Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
		MyBase.OnPropertyChanged(sender, OldValue)
		If sender.Name = "SpellCheckerDictionary_LanguageCode1" OrElse sender.Name = "SpellCheckerDictionary_LanguageCode2" Then
			Dim lang1 As String = CStr(Properties("SpellCheckerDictionary_LanguageCode1").Value)
			Dim lang2 As String = CStr(Properties("SpellCheckerDictionary_LanguageCode2").Value)
			' An empty second code repeats the first, so "de" and "" give "de-de".
			If lang2 = "" Then lang2 = lang1
			Properties("SpellCheckerDictionary_LanguageCode").ManagedValue = lang1 & "-" & lang2
		End If
	End Sub

End Class
End Namespace
