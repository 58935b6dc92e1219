' Represents an employee record that also carries account-contact properties. Creating it under an
' account parent defaults the account. Each change to a Personnel_ property is copied into the
' matching AccountContact_ property. The account field is disabled on layout and after save. A
' shared hook rebuilds the property-change menu from a fixed list, and further members build a
' postal address from the personnel table, map salutation properties and convert the item to
' another business object.
Namespace Personnels

Public Class ExternalEmployee
	Inherits Employee

	Protected Overrides Sub OnCreate()
		MyBase.OnCreate()
		' Applies only to a new, unsaved item (ID 0) whose parent is the account business object,
		' identified by its constant ID.
		If ID = 0 AndAlso Parent IsNot Nothing AndAlso Parent.BusinessObject.ID = Nortavex.Business.Constants.Accounts.Objects.Account.Id Then
			TrySetDefaultValue("Account_ID", Properties("AccountContact_Account_ID"))
		End If
	End Sub

	Protected Overrides Sub OnPropertyChanged(sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty,
											  OldValue As Object)
		MyBase.OnPropertyChanged(sender, OldValue)
		' Mirrors a personnel field onto its contact twin by swapping the prefix; for example,
		' Personnel_Language_Dimension_ID is copied to AccountContact_Language_Dimension_ID.
		If sender.Name.StartsWith("Personnel_") Then
			Dim OtherPropertyName As String = "AccountContact_" & sender.Name.Substring("Personnel_".Length)
			' Nothing is copied when no twin exists or the twin is IsManaged; otherwise the value
			' goes in through ManagedValue.
			If Properties.Exists(OtherPropertyName) AndAlso Not Properties.Item(OtherPropertyName).IsManaged Then
				Properties.Item(OtherPropertyName).ManagedValue = sender.Value
			End If
		End If
	End Sub

	Public Shared Sub OnAddActionsMenu(sharedactions As OblaTec.BW2Browser.BusinessObjects.SharedActions,
									   ItemID As Long,
									   boi As OblaTec.BW2Browser.Infos.BusinessObjectInfo)
		' The flag is set to False on every call, even when no propertychange submenu exists.
		sharedactions.MenuItem.CustomData("BW2@AddPropertyChangeActions") = False
		If sharedactions.MenuItem.KeyExists("propertychange") Then
			Dim PropertyChangesMenu As OblaTec.BW2Browser.Tools.MenuItem = sharedactions.MenuItem("propertychange")
			' The submenu is emptied first, so it ends up holding only the list built below.
			PropertyChangesMenu.Clear()
			' Array order is menu order, and the parameterless entries sit between groups of
			' related properties. Dimension and lookup IDs use LoadFromCache; the rest use None.
			Dim PropertyChanges As OblaTec.BW2Browser.Tools.PropertyChangeActionInfo() = {
				New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Personnel_Active", OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.None, False),
				New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("AccountContact_Influence_Dimension_ID", OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache, False),
				New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo,
				New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Personnel_Language_Dimension_ID", OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache, False),
				New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("AccountContact_Sales_Personnel_ID", OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.None, False),
				New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("AccountContact_Support_Personnel_ID", OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.None, False),
				New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo,
				New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("AccountContact_Gift_Dimension_ID", OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache, False),
				New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo,
				New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Personnel_Company_ID", OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache, False),
				New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Personnel_CompanySite_ID", OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache, False),
				New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Personnel_BusinessUnit_Dimension_ID", OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache, False),
				New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Personnel_CostUnit_ID", OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache, False),
				New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo,
				New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Personnel_Manager_Personnel_ID", OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.None, False),
				New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Personnel_Assistant_Personnel_ID", OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.None, False),
				New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo,
				New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Personnel_Priority_Dimension_ID", OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache, False),
				New OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Personnel_Flag_Dimension_ID", OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache, False)
			}
			sharedactions.AddPropertyChangeActions(PropertyChangesMenu, ItemID, boi, PropertyChanges)
		End If
	End Sub

	Public Overridable Function GetMailingAddressPrivate() As String
		' ID stays 0 when neither Personnel_ID nor a property found as _Personnel_ID exists.
		Dim ID As Long = 0
		If Me.Properties.Exists("Personnel_ID") Then
			ID = Me.Properties("Personnel_ID").Value
		Else
			Dim Personal_IdProperty As OblaTec.BW2Browser.BusinessObjects.BusinessProperty = Me.FindProperty("_Personnel_ID")
			If Personal_IdProperty IsNot Nothing Then ID = Personal_IdProperty.Value
		End If
		Dim Sql As String
		Sql = "SELECT Personnel_Salutation, Personnel_Title, Personnel_FirstName, Personnel_MiddleName, Personnel_LastName, Personnel_AddressLine1, Personnel_AddressLine2, Personnel_Street, Personnel_POBox, Personnel_PostalCode, Personnel_City, Personnel_Country_Dimension_ID"
		Sql &= " FROM terpPersonnels"
		Sql &= " WHERE Personnel_ID = " & ID
		Dim tbl As OblaTec.BW2Browser.Tools.Table
		' Every field below is read from row 0 of this result.
		tbl = Me.GetTable(Sql)

		Dim StrPost As String = ""
		' The first line joins salutation and title, and Trim drops the gap when one is blank.
		StrPost &= Trim(CStr(tbl.GetValue(0, "Personnel_Salutation")) & " " & CStr(tbl.GetValue(0, "Personnel_Title")))
		' The name is joined the same way. For example, salutation "Mr", no title, first name
		' "Ann", no middle name and last name "Lee" give "Mr Ann Lee".
		StrPost = Trim(StrPost & " " & Trim(CStr(tbl.GetValue(0, "Personnel_FirstName")) & " " & CStr(tbl.GetValue(0, "Personnel_MiddleName"))) & " " & CStr(tbl.GetValue(0, "Personnel_LastName"))) & vbNewLine
		Dim Temp As String
		Temp = Trim(CStr(tbl.GetValue(0, "Personnel_AddressLine1")))
		' Each address part is added on its own line only when it is non-blank after trimming.
		If Temp <> "" Then StrPost = StrPost & Temp & vbNewLine
		Temp = Trim(CStr(tbl.GetValue(0, "Personnel_AddressLine2")))
		If Temp <> "" Then StrPost = StrPost & Temp & vbNewLine
		Temp = Trim(CStr(tbl.GetValue(0, "Personnel_Street")))
		If Temp <> "" Then StrPost = StrPost & Temp & vbNewLine
		Temp = Trim(CStr(tbl.GetValue(0, "Personnel_POBox")))
		If Temp <> "" Then StrPost = StrPost & Temp & vbNewLine
		' Postal code and city share one line, such as "12345 Springfield", and this line is
		' skipped when both are blank.
		Temp = Trim(CStr(tbl.GetValue(0, "Personnel_PostalCode")) & " " & CStr(tbl.GetValue(0, "Personnel_City")))
		If Temp <> "" Then StrPost = StrPost & Temp & vbNewLine

		' Each pass merges a pair of line breaks into one, so three passes shrink longer runs of
		' empty lines.
		StrPost = Replace(StrPost, vbNewLine & vbNewLine, vbNewLine)
		StrPost = Replace(StrPost, vbNewLine & vbNewLine, vbNewLine)
		StrPost = Replace(StrPost, vbNewLine & vbNewLine, vbNewLine)

		Return StrPost
	End Function

	Protected Overrides Sub OnLayout()
		MyBase.OnLayout()

		' For a new item, the account is locked only when the parent has an Account_ID property
		' and its ID equals the account already set here, which is the case after OnCreate
		' defaulted it.
		If Me.ID = 0 Then
			Dim AccountID As Long = Me.Properties.Item("AccountContact_Account_ID").Value
			If Me.Parent IsNot Nothing AndAlso Me.Parent.Properties.Exists("Account_ID") AndAlso Me.Parent.ID = AccountID Then
				Me.Properties.Item("AccountContact_Account_ID").FindControl.Enabled = False
			End If
		ElseIf Me.Visible Then
			Try
				Me.Properties.Item("AccountContact_Account_ID").FindControl.Enabled = False
			Catch
			End Try
		End If
	End Sub

	''' <summary>
	''' Applies the same lock right after a save, so an item that has just been created also loses
	''' the ability to change its account.
	''' </summary>
	Private Sub AccountContact_AfterSave(sender As OblaTec.BW2Browser.BusinessObjects.BusinessItem) Handles MyBase.AfterSave
		If Me.Visible Then
			Try
				Me.Properties.Item("AccountContact_Account_ID").FindControl.Enabled = False
			Catch
			End Try
		End If
	End Sub

	Protected Overrides Function FindSalutationProperty() As OblaTec.BW2Browser.BusinessObjects.BusinessProperty
		Return Me.Properties("Personnel_Salutation")
	End Function

	Protected Overrides Function FindLetterSalutationProperty(SalutationType As Nortavex.Business.Common.SalutationType) _
			As OblaTec.BW2Browser.BusinessObjects.BusinessProperty
		' Letter maps to LetterSalutation1 and Email maps to LetterSalutation2; any other type
		' yields Nothing.
		Select Case SalutationType
			Case Nortavex.Business.Common.SalutationType.Letter
				Return Me.Properties("Personnel_LetterSalutation1")
			Case Nortavex.Business.Common.SalutationType.Email
				Return Me.Properties("Personnel_LetterSalutation2")
			Case Else
				Return Nothing
		End Select
	End Function

	''' <summary>
	''' Marked with the CallableAction attribute so it can be invoked as an action.
	''' </summary>
	<OblaTec.BW2Browser.BusinessObjects.CallableAction()>
	Public Sub ConvertToContact()
		Const ContactBOId = "131c25cc-2c4b-4f8a-8783-551db4613042"
		' Converts this item into the business object type found under the fixed ID in the portal
		' configuration.
		Me.ConvertTo(Portal.ConfigurationInfo.BusinessObjectInfos(ContactBOId))
	End Sub

End Class

End Namespace
