Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database

Namespace CustomerProjects.FENRIRIA
	''' <summary>
	''' Import where a row is an account, a contact of an account, or a contact-group row that gets
	''' its own private account.
	''' </summary>
	Public Class ImportAccountAndContacts
		Inherits ImportExport.FromExcel.ImportAccountAndContacts

		''' <summary>
		''' Phone, fax and email of the last saved row, separated by vbNullChar, compared in CreateContact.
		''' </summary>
		Private m_PreviousInfo As String = ""

		''' <summary>
		''' Account key of the last saved row, compared in CreateContact.
		''' </summary>
		Private m_PreviousAccountKey As String = ""

		''' <summary>
		''' Keys of private accounts created in this run, so a key is never used for a second
		''' private account.
		''' </summary>
		Private m_PrivateAccountsKeys As New Hashtable

		Public Sub New(ByVal BItem As BusinessItem, ByVal BOGUID As String, Optional ByVal AdditionalProperties As Hashtable = Nothing)
			MyBase.New(BItem, BOGUID, AdditionalProperties)
		End Sub

		Protected Overrides Sub OnBeforeImportItem(ByVal DBS As DBScript, ByRef Cancel As Boolean)

			Dim hasAccount As Boolean
			Dim hasContact As Boolean

			Dim lastName As String = GetValue(m_ExcelDataRowIndex, "Account_LastName")
			If lastName Is Nothing Then

				lastName = ""

			End If
			If lastName <> "" Then

				Dim addressLine1 As String = Trim(If(GetValue(m_ExcelDataRowIndex, "Account_AddressLine1"), ""))
				Dim street As String = Trim(If(GetValue(m_ExcelDataRowIndex, "Account_Street"), ""))
				Dim postalCode As String = Trim(If(GetValue(m_ExcelDataRowIndex, "Account_PostalCode"), ""))
				Dim city As String = Trim(If(GetValue(m_ExcelDataRowIndex, "Account_City"), ""))
				Dim country As String = Trim(If(GetValue(m_ExcelDataRowIndex, "Account_Country_Dimension_ID"), ""))
				' All six parts are joined, blank ones included. Example: "Smith;;Main
				' St;1000;Town;".
				m_AccountKey = Trim(lastName) & ";" & Trim(addressLine1) & ";" & Trim(street) & ";" & Trim(postalCode) & ";" & Trim(city) & ";" & Trim(country)

			End If

			' hasAccount is true when the row has a contact last name. hasContact is true when any
			' group in ContactsIsMemberOfGroups is non-blank.
			hasAccount = Trim(If(GetValue(m_ExcelDataRowIndex, "AccountContact_LastName"), "")) <> ""
			hasContact = False
			' Example: " ;A" sets hasContact because of "A".
			For Each v As String In Split(Trim(If(GetValue(m_ExcelDataRowIndex, "ContactsIsMemberOfGroups"), "")), ";")

				If Trim(If(v, "")) <> "" Then

					hasContact = True
					Exit For

				End If

			Next
			If hasAccount Then

				' With no key, the contact goes to the previous account. This throws if no account
				' was imported before.
				If m_AccountKey = "" Then

					'No account to check
					Cancel = True
					If m_PreviousKey = "" Then

						Throw New Exception(m_BItem.GetCaptionByKey("NoAccountKey"))

					End If

					CreateContact(DBS, m_PreviousKey)

				Else

					If m_AccountsKeys.ContainsKey(m_AccountKey) Then

						'Existing account
						Cancel = True
						CreateContact(DBS, m_AccountsKeys(m_AccountKey))

					End If

				End If

			Else

				' Groups without a contact name create a private account. This fails if there is
				' no key or the key was already used in this run.
				If hasContact Then
					'Contact without an account

					Cancel = True

					If m_AccountKey = "" Then

						'No account to create
						Throw New Exception(m_BItem.GetCaptionByKey("NoAccountKey"))

					Else
						If m_PrivateAccountsKeys.ContainsKey(m_AccountKey) Then

							'Account for that contact has already been created
							Throw New Exception(Replace(m_BItem.GetCaptionByKey("PrivateAccountAlreadyExists"), "[{AccountKey}]", m_AccountKey, 1, -1, CompareMethod.Text))

						Else

							CreatePrivateAccount(DBS)

						End If

					End If

				Else

					' Neither contact name nor groups means an account-only row, and a known key
					' is reported as an error.
					If m_AccountsKeys.ContainsKey(m_AccountKey) Then

						'Only an account, so it's already created
						Cancel = True
						Throw New Exception(Replace(m_BItem.GetCaptionByKey("AccountAlreadyExists"), "[{AccountKey}]", m_AccountKey, 1, -1, CompareMethod.Text))

					End If

				End If

			End If

		End Sub

		Protected Overrides Sub OnAfterSaveItem(ByVal DBS As DBScript, ByVal BItem As BusinessItem)
			MyBase.OnAfterSaveItem(DBS, BItem)
			' Remembered so that later contact rows can drop values repeated from this row.
			m_PreviousInfo = Trim(If(GetValue(m_ExcelDataRowIndex, "Account_Phone1"), ""))
			m_PreviousInfo &= vbNullChar & Trim(If(GetValue(m_ExcelDataRowIndex, "Account_Fax1"), ""))
			m_PreviousInfo &= vbNullChar & Trim(If(GetValue(m_ExcelDataRowIndex, "Account_Email1"), ""))
			m_PreviousAccountKey = m_AccountKey
		End Sub

		''' <summary>
		''' Private accounts are individual, inactive and require activation. Identifiers from both
		''' group columns go on the account.
		''' </summary>
		Private Sub CreatePrivateAccount(ByVal DBS As DBScript)

			Dim accountItem As BusinessItem = MyBase.BusinessItem.CreateItem(m_BOGUID, True)

			'Force IsIndividual to True
			accountItem.Properties("Account_IsIndividualAccount").Value = True

			'Force ImportRequiresActivation to True
			accountItem.Properties("Account_ImportRequiresActivation").Value = True

			'Force account inactive
			accountItem.Properties("Account_Active").Value = False

			'Set account fields
			SetValues(accountItem, m_Properties, "")

			'Save with no confirm
			accountItem.SaveAndCloseToDBScript(DBS, False)

			'Set identifiers
			If m_AccountGroupesColumnIndex > 0 Then

				m_IdentifierHelper.CreateIdentifiers(DBS, accountItem.GUID, GetValue(m_ExcelDataRowIndex, m_AccountGroupesColumnIndex))

			End If
			' Contact groups attach to the account here because no contact item is created.
			If m_ContactsGroupesColumnIndex > 0 Then

				m_IdentifierHelper.CreateIdentifiers(DBS, accountItem.GUID, GetValue(m_ExcelDataRowIndex, m_ContactsGroupesColumnIndex))

			End If

			' The account is only written to the script, so it is kept as a ResolveID of its
			' UniqueId.
			m_PrivateAccountsKeys(m_AccountKey) = New ResolveID(accountItem.UniqueId, True)

		End Sub

		''' <summary>
		''' Contact phone, fax and email come from the Account_ columns. Each is set unless both the
		''' account and the value match the previous saved row.
		''' </summary>
		Protected Overrides Sub CreateContact(ByVal DBS As DBScript, ByVal AccountID As Object)
			Dim contactItem As BusinessItem = MyBase.BusinessItem.CreateItem(m_ContactGUID, True)
			contactItem.Properties("AccountContact_Account_ID").Value = AccountID

			'Force ImportRequiresActivation to True
			contactItem.Properties("AccountContact_ImportRequiresActivation").Value = True

			SetValues(contactItem, m_ContactProperties, "")

			' If same account and value is the same as already saved, field is reset
			Dim sameAccount As Boolean = (m_AccountKey = "" OrElse m_AccountKey = m_PreviousAccountKey)
			Dim value As String = Trim(If(GetValue(m_ExcelDataRowIndex, "Account_Phone1"), ""))
			If Not sameAccount OrElse Split(m_PreviousInfo, vbNullChar)(0) <> value Then

				contactItem.Properties("AccountContact_Phone1").Value = value

			End If
			value = Trim(If(GetValue(m_ExcelDataRowIndex, "Account_Fax1"), ""))
			If Not sameAccount OrElse Split(m_PreviousInfo, vbNullChar)(1) <> value Then

				contactItem.Properties("AccountContact_Fax1").Value = value

			End If
			value = Trim(If(GetValue(m_ExcelDataRowIndex, "Account_Email1"), ""))
			If Not sameAccount OrElse Split(m_PreviousInfo, vbNullChar)(2) <> value Then

				contactItem.Properties("AccountContact_Email1").Value = value

			End If

			contactItem.SaveAndCloseToDBScript(DBS, False)

			If m_ContactsGroupesColumnIndex > 0 Then

				m_ContactIdentifierHelper.CreateIdentifiers(DBS, contactItem.GUID, GetValue(m_ExcelDataRowIndex, m_ContactsGroupesColumnIndex))

			End If

		End Sub
	End Class
End Namespace
