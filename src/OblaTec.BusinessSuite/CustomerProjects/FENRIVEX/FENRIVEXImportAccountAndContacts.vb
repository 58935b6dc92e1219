' Customer-specific Excel import of accounts and contacts that keys accounts by last name plus
' whichever postal code, city and country columns the sheet has. Before each row it decides
' whether the row only adds a contact to an account already known, and in that case it cancels the
' base account import.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database

Namespace CustomerProjects.FENRIVEX
	Public Class FENRIVEXImportAccountAndContacts
		Inherits ImportExport.FromExcel.ImportAccountAndContacts

		Public Sub New(ByVal BItem As BusinessItem, ByVal BOGUID As String, Optional ByVal AdditionalProperties As Hashtable = Nothing)
			MyBase.New(BItem, BOGUID, AdditionalProperties)

			'Default set code
			m_IdentifierHelper.DefaultSetCodeAsCaption = True
			m_ContactIdentifierHelper.DefaultSetCodeAsCaption = True

		End Sub

		Protected Overrides Sub OnBeforeImportItem(ByVal DBS As DBScript, ByRef Cancel As Boolean)

			Dim lastName As String = GetValue(m_ExcelDataRowIndex, "Account_LastName")
			If lastName Is Nothing Then

				lastName = ""

			End If
			If lastName <> "" Then

				m_AccountKey = Trim(lastName)
				' Each optional column adds a segment only when the sheet has it, e.g.
				' "Smith;8000;Zurich" for a sheet without a country column.
				If Columns.ContainsKey("Account_PostalCode") Then

					m_AccountKey &= ";" & Trim(If(GetValue(m_ExcelDataRowIndex, "Account_PostalCode"), ""))

				End If
				If Columns.ContainsKey("Account_City") Then

					m_AccountKey &= ";" & Trim(If(GetValue(m_ExcelDataRowIndex, "Account_City"), ""))

				End If
				If Columns.ContainsKey("Account_Country_Dimension_ID") Then

					m_AccountKey &= ";" & Trim(If(GetValue(m_ExcelDataRowIndex, "Account_Country_Dimension_ID"), ""))

				End If

			End If

			' A row with no key attaches its contact to m_PreviousKey, and the import fails when
			' that is still empty.
			If m_AccountKey = "" Then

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

		End Sub

	End Class
End Namespace
