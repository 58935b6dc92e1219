' Provides the text that the report designer asks for in project reports. OnInvokeFunction maps a
' function name to one of four string builders and writes the result into the calling control, and
' it hands any other name to the base report. Each builder reads the project business item held by
' the ReportEngine and queries through its Portal. It joins only the non-empty parts with ", " or
' line breaks, so missing values leave no stray separators. The address and contact builders read
' one linked record and return "" when its ID is 0. The personnel and partner builders list the
' rows linked to the project ID, one per line.
Imports OblaTec.BW2Browser.Tools

Namespace Reports.ActiveReport.Reports.Projects
	Public MustInherit Class ProjectBase

		Inherits ReportBase

		'**************************************************************************************************
		'** Constructor 
		'**************************************************************************************************

		Sub New(ByVal R As ReportEngine)
			MyBase.New(R)
		End Sub

		'**************************************************************************************************
		'** Called when the report designer wants to invoke a function
		'**************************************************************************************************

		Protected Overrides Sub OnInvokeFunction(Control As ReportBase.ARControls.ARControl, FunctionName As String)

			Dim Item As BW2Browser.BusinessObjects.BusinessItem = ReportEngine.BusinessItem

			' Names not matched by a Case go to MyBase, so a derived report can still use the base
			' report's own functions.
			Select Case FunctionName
				Case "GetAccountAddressInfo"
					Control.Value = GetAccountAddressInfo()

				Case "GetContactInfo"
					Control.Value = GetContactInfo()

				Case "GetPersonnels"
					Control.Value = GetPersonnels()

				Case "GetProjectPartners"
					Control.Value = GetProjectPartners()

				Case Else
					MyBase.OnInvokeFunction(Control, FunctionName)
			End Select

		End Sub

		'**************************************************************************************************
		'** Returns account address, phone, fax
		'**************************************************************************************************

		Function GetAccountAddressInfo() As String

			Dim BusinessItem As BW2Browser.BusinessObjects.BusinessItem = ReportEngine.BusinessItem

			' An ID of 0 means no account is linked. In that case the method returns "" without
			' running the query.
			Dim ID As Long = CLng(BusinessItem.Properties("Project_Account_ID").Value)

			If ID = 0 Then
				Return ""
			End If

			Dim SQL As String = "SELECT Account_FirstName, Account_LastName, Account_Street, "
			SQL &= "Account_POBox, Account_PostalCode, Account_City, Account_Country_Dimension_ID, Account_Phone1, Account_Fax1 "
			SQL &= "FROM terpAccounts WHERE Account_ID = " & ID
			' The query filters on a single account ID, and only row 0 of the result is read
			' below.
			Dim Table As Table = BusinessItem.Portal.GetTable(SQL)

			' City, Country
			Dim CityCountry As String = CStr(Table.GetValue(0, "Account_PostalCode")) & " " & CStr(Table.GetValue(0, "Account_City"))
			Dim Country As String = BusinessItem.Portal.Cache.GetItemTextShort(CLng(Table.GetValue(0, "Account_Country_Dimension_ID")))
			' The country prefix uses the short text of the country dimension item. For example,
			' country "DE", postal code "10115" and city "Berlin" give "DE-10115 Berlin".
			If Country <> "" AndAlso CityCountry <> "" Then CityCountry = Country & "-" & CityCountry

			' Street
			Dim Street As String = CStr(Table.GetValue(0, "Account_Street"))
			' The street goes in front of the city part: "Main St 1, DE-10115 Berlin".
			If Street <> "" Then
				If CityCountry <> "" Then
					CityCountry = Street & ", " & CityCountry
				Else
					CityCountry = Street
				End If
			End If

			' Name
			Dim Name As String = Trim(CStr(Table.GetValue(0, "Account_FirstName")) & " " & CStr(Table.GetValue(0, "Account_LastName")))
			If Name <> "" Then
				If CityCountry <> "" Then
					CityCountry = Name & ", " & CityCountry
				Else
					CityCountry = Name
				End If
			End If

			' Phone, Fax
			Dim Phone As String = ""
			Dim Phone1 As String = CStr(Table.GetValue(0, "Account_Phone1"))
			' The labels come from the caption keys "PhoneShort" and "Fax". The ", " separator is
			' added only when a phone number exists, giving "<PhoneShort>: 123, <Fax>: 456".
			If Phone1 <> "" Then Phone = BusinessItem.GetCaptionByKey("PhoneShort") & ": " & Phone1
			Dim Fax1 As String = CStr(Table.GetValue(0, "Account_Fax1"))
			If Fax1 <> "" Then
				If Phone1 <> "" Then Phone &= ", "
				Phone &= BusinessItem.GetCaptionByKey("Fax") & ": " & Fax1
			End If

			' Phone and fax go on their own line below the name and address. With no address they
			' become the whole result.
			If Phone <> "" Then
				If CityCountry = "" Then
					CityCountry = Phone
				Else
					CityCountry &= vbNewLine & Phone
				End If
			End If

			Return CityCountry

		End Function

		'**************************************************************************************************
		'** Returns contact name, phone
		'**************************************************************************************************

		Function GetContactInfo() As String

			' CType throws an InvalidCastException if the report's business item is not a
			' BusinessSuiteBase.
			Dim BusinessItem As BusinessSuiteBase = CType(ReportEngine.BusinessItem, BusinessSuiteBase)

			Dim ID As Long = CLng(BusinessItem.Properties("Project_AccountContact_ID").Value)
			' A contact ID of 0 returns "" before any query or e-mail lookup.
			If ID = 0 Then
				Return ""
			End If

			Dim SQL As String = "SELECT AccountContact_FirstName, AccountContact_LastName, AccountContact_Phone1 "
			SQL &= "FROM terpAccountsContacts WHERE AccountContact_ID = " & ID
			Dim Table As Table = BusinessItem.Portal.GetTable(SQL)

			' Phone
			Dim CityCountry As String = ""
			Dim Phone1 As String = CStr(Table.GetValue(0, "AccountContact_Phone1"))
			' The phone part is built first so that the name can be put in front of it: "First
			' Last, <PhoneShort>: 123".
			If Phone1 <> "" Then CityCountry = BusinessItem.GetCaptionByKey("PhoneShort") & ": " & Phone1

			' Name
			Dim Name As String = Trim(CStr(Table.GetValue(0, "AccountContact_FirstName")) & " " & CStr(Table.GetValue(0, "AccountContact_LastName")))
			If Name <> "" Then
				If CityCountry <> "" Then
					CityCountry = Name & ", " & CityCountry
				Else
					CityCountry = Name
				End If
			End If

			' The e-mail address comes from the e-mail address service resolved through the
			' container, keyed by the contact ID. It is appended on its own line.
			Dim EMail As String = Nortavex.ContainerFactory.GetItem(Of Nortavex.Business.Common.IEmailAddressService)(Nothing).GetItemEmailAddress(ID)
			If EMail <> "" Then
				If CityCountry = "" Then
					CityCountry = EMail
				Else
					CityCountry &= vbNewLine & EMail
				End If
			End If


			Return CityCountry

		End Function

		'**************************************************************************************************
		'** Returns a list of all personnels involved
		'**************************************************************************************************

		Function GetPersonnels() As String

			Dim Item As BW2Browser.BusinessObjects.BusinessItem = ReportEngine.BusinessItem

			Dim S As String = ""

			' Lists the personnel linked to the project's own ID, sorted by last name and then
			' first name, so the output order matches the "Last, First" text.
			Dim SQL As String = "SELECT Personnel_FirstName, Personnel_LastName "
			SQL &= "FROM terpProjectsPersonnels "
			SQL &= "INNER JOIN terpPersonnels ON Personnel_ID = ProjectPersonnel_Personnel_ID "
			SQL &= "WHERE ProjectPersonnel_Project_ID = " & Item.ID
			SQL &= " ORDER BY Personnel_LastName, Personnel_FirstName "
			Dim Table As Table = Item.Portal.GetTable(SQL)
			For i As Integer = 0 To Table.RowCount - 1
				Dim FirstName As String = CStr(Table.GetValue(i, "Personnel_FirstName"))
				Dim LastName As String = CStr(Table.GetValue(i, "Personnel_LastName"))
				' Builds "Last, First", or just whichever name is present. Every row after the
				' first starts on a new line.
				If FirstName <> "" Then
					If LastName <> "" Then LastName &= ", "
					LastName &= FirstName
				End If
				If S <> "" Then S &= vbNewLine
				S &= LastName
			Next

			Return S

		End Function

		'**************************************************************************************************
		'** Returns a list of all project partners
		'**************************************************************************************************

		Function GetProjectPartners() As String

			Dim Item As BW2Browser.BusinessObjects.BusinessItem = ReportEngine.BusinessItem

			Dim S As String = ""

			Dim SQL As String = "SELECT ProjectAccount_ContactName, Account_FirstName, Account_LastName, AccountContact_FirstName, AccountContact_LastName "
			SQL &= "FROM terpProjectsAccounts "
			SQL &= "INNER JOIN terpAccounts ON Account_ID = ProjectAccount_Account_ID "
			' The account join is an inner join, so a partner row appears only if its account
			' exists. The contact join is a left join, so a row without a linked contact still appears.
			SQL &= "LEFT JOIN terpAccountsContacts ON AccountContact_ID = ProjectAccount_AccountContact_ID "
			SQL &= "WHERE ProjectAccount_Project_ID = " & Item.ID
			' Rows are sorted by account name, so partners of the same account stay together.
			SQL &= " ORDER BY Account_FirstName, Account_LastName, ProjectAccount_ContactName "
			Dim Table As Table = Item.Portal.GetTable(SQL)
			For i As Integer = 0 To Table.RowCount - 1
				Dim PartnerName As String = ""
				' A contact name stored on the partner row replaces everything else. Otherwise the
				' text is the account name followed by the linked contact's name, for example
				' "Acme Ltd, First Last".
				If CStr(Table.GetValue(i, "ProjectAccount_ContactName")) = "" Then
					PartnerName = Trim(CStr(Table.GetValue(i, "Account_FirstName")) & " " & CStr(Table.GetValue(i, "Account_LastName")))
					Dim ContactName As String = Trim(CStr(Table.GetValue(i, "AccountContact_FirstName")) & " " & CStr(Table.GetValue(i, "AccountContact_LastName")))

					If ContactName <> "" Then
						If PartnerName <> "" Then PartnerName &= ", "
						PartnerName &= ContactName
					End If
				Else
					PartnerName = CStr(Table.GetValue(i, "ProjectAccount_ContactName"))
				End If
				If S <> "" Then S &= vbNewLine
				S &= PartnerName
			Next

			Return S

		End Function

	End Class
End Namespace
