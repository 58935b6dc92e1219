Namespace Personnels

Public Class PersonnelCompanyRelation
	Inherits BusinessSuiteBase

	Protected Overrides Sub OnPropertyChanged(sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, OldValue As Object)
		MyBase.OnPropertyChanged(sender, OldValue)
		' On a new relation, any other property change resets a set company site to 0.
		If Me.ID = 0 AndAlso sender IsNot Me.Properties("PersonnelCompany_CompanySite_ID") AndAlso CLng(Me.Properties("PersonnelCompany_CompanySite_ID").Value) <> 0 Then
			Me.Properties("PersonnelCompany_CompanySite_ID").Value = 0
		End If
	End Sub

End Class

End Namespace
