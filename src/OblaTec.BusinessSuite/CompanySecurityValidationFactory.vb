' Picks and builds the company security validation that belongs to an owner business object. Three
' fixed business object GUIDs each map to one validation type, and membership of either of two
' business object groups maps to product validation. Any other owner yields Nothing. Both public
' overloads share the type lookup, then build the instance through Activator with either the owner
' ID or the open BusinessItem.
Imports OblaTec.BW2Browser.BusinessObjects

Public Class CompanySecurityValidationFactory

	''' <summary>
	''' Get the type of CompanySecurityValidation to be created for the specified BO (guid)
	''' </summary>
	''' <param name="ownerBoGuid">Owner Bo guid</param>
	Private Shared Function GetValidationType(ByVal ownerBoGuid As String) As Type
		' The ID is looked up before the GUID comparisons, but only the group membership checks
		' use it.
		Dim ownerId As Long = OblaTec.BW2Browser.Portal.CurrentInstance.GetItemIDbyGUID(ownerBoGuid)
		If String.CompareOrdinal(ownerBoGuid, "ac3696fc-f1f5-42bd-b91e-e0aa828060be") = 0 Then
			Return GetType(Financials.TaxcodeCompanySecurityValidation)
		ElseIf String.CompareOrdinal(ownerBoGuid, "87aeda5d-8bc8-4eeb-aa12-5c2e18f9ba2b") = 0 Then
			Return GetType(Financials.FinancialAccountCompanySecurityValidation)
		ElseIf String.CompareOrdinal(ownerBoGuid, "ac83260e-4585-4df0-bc37-8c90649a4e27") = 0 Then
			Return GetType(Accounts.AccountCompanySecurityValidation)
		ElseIf OblaTec.BW2Browser.Portal.CurrentInstance.IsBOIDInGroup(ownerId, "a91394fa-4495-4c0a-9f1b-fbd334ddeefe") OrElse
			OblaTec.BW2Browser.Portal.CurrentInstance.IsBOIDInGroup(ownerId, "0490015d-86a2-4c5a-9d60-f784e0a560e8") Then
			Return GetType(BusinessSuite.Products.ProductCompanySecurityValidation)
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Get CompanySecurityValidation for desired ownerBO
	''' </summary>
	Public Shared Function GetValidationByOwner(ByVal ownerBoGuid As String, ByVal ownerId As Long) As CompanySecurityValidation
		Dim ValidationType As Type = GetValidationType(ownerBoGuid)

		If ValidationType IsNot Nothing Then
			' The chosen type must have a public constructor that accepts a Long. The caller's
			' ownerId is passed, not the ID looked up from the GUID.
			Return CType(Activator.CreateInstance(ValidationType, ownerId), CompanySecurityValidation)
		Else
			Return Nothing
		End If
	End Function


	Public Shared Function GetValidationByOwner(ByVal biOwner As BusinessItem) As CompanySecurityValidation
		If biOwner Is Nothing OrElse biOwner.IsClosed Then
			' A null or closed item is rejected before its BusinessObject is read, because the
			' validation is built from the live item.
			Throw New ArgumentException("Company security validation cannot be created for a closed object")
		End If

		Dim ValidationType As Type = GetValidationType(biOwner.BusinessObject.GUID)

		If ValidationType IsNot Nothing Then
			' The chosen type must have a public constructor that accepts a BusinessItem.
			Return CType(Activator.CreateInstance(ValidationType, biOwner), CompanySecurityValidation)
		Else
			Return Nothing
		End If
	End Function

End Class
