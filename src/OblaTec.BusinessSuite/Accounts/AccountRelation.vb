' Keeps an account relation's two ends consistent and controls who may edit it. Each side can
' point to an account or account contact, or to a personnel contact, and the second side can also
' point to personnel. Setting one kind to a nonzero ID clears the competing kinds on that side.
' SetReadOnly locks the Private flag for anyone but the owner and makes a private relation
' read-only for other users.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports Nortavex.Business.Common
Imports Nortavex.Business.Constants

Namespace Accounts
Public Class AccountRelation
	Inherits BusinessSuiteBase

	Protected Overrides Sub OnPropertyChanged(ByVal sender As BW2Browser.BusinessObjects.BusinessProperty, ByVal OldValue As Object)
		MyBase.OnPropertyChanged(sender, OldValue)

		' Only nonzero Long values trigger clearing, so the resets to 0 below do not cascade into
		' further clearing.
		If TypeOf sender.Value Is Long AndAlso CLng(sender.Value) <> 0 Then
			Dim propertyname As String = sender.Name

			Select Case propertyname
				Case "AccountRelation_First_Account_ID", "AccountRelation_First_AccountContact_ID"
					Properties("AccountRelation_First_PersonnelContact_ID").Value = 0

				Case "AccountRelation_First_PersonnelContact_ID"
					Properties("AccountRelation_First_Account_ID").Value = 0
					Properties("AccountRelation_First_AccountContact_ID").Value = 0

				Case "AccountRelation_Second_Account_ID", "AccountRelation_Second_AccountContact_ID"
					Properties("AccountRelation_Second_PersonnelContact_ID").Value = 0
					Properties("AccountRelation_Personnel_ID").Value = 0

				Case "AccountRelation_Second_PersonnelContact_ID"
					Properties("AccountRelation_Second_Account_ID").Value = 0
					Properties("AccountRelation_Second_AccountContact_ID").Value = 0
					Properties("AccountRelation_Personnel_ID").Value = 0

				Case "AccountRelation_Personnel_ID"
					Properties("AccountRelation_Second_Account_ID").Value = 0
					Properties("AccountRelation_Second_AccountContact_ID").Value = 0
					Properties("AccountRelation_Second_PersonnelContact_ID").Value = 0
			End Select
		End If
	End Sub

	''' <summary>
	''' ReadOnly is reset to False before the base runs, so each call starts fresh. An owner ID of 0
	''' means no owner and turns both rules off. For example, owner 12, current user 7 and Private
	''' True give a read-only item.
	''' </summary>
	Protected Overrides Sub SetReadOnly()
		Me.ReadOnly = False

		MyBase.SetReadOnly()

		Properties("AccountRelation_Private").ReadOnly = (CLng(Properties("AccountRelation_Owner_User_ID").Value) <> 0 AndAlso CLng(Properties("AccountRelation_Owner_User_ID").Value) <> Portal.User.ID)

		If Not Me.ReadOnly Then
			Me.ReadOnly = (CBool(Properties("AccountRelation_Private").Value) AndAlso CLng(Properties("AccountRelation_Owner_User_ID").Value) <> 0 AndAlso CLng(Properties("AccountRelation_Owner_User_ID").Value) <> Portal.User.ID)
		End If
	End Sub
End Class

''' <summary>
''' Represents an individual account. Serves only form inheritance purposes.
''' </summary>
Public Class AccountIndividual
	Inherits AccountBase

End Class

End Namespace
