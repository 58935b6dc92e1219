' Compares the seat count licensed for the Exchange web services connector module against the
' seats actually in use, and returns both with that module's id and name. ValidateLicense reads
' the cap and the module from the shared license checker and counts usage with one SQL query
' through the portal. The result only carries the numbers, so deciding whether usage exceeds the
' license is left to the caller.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Controls

Namespace Administration
	Public Class ExchangeConnectorLicenseValidator
		Private ReadOnly Property Portal As BW2Browser.Portal

		Public Sub New(portal As BW2Browser.Portal)
			Me._Portal = portal
		End Sub

		Public Function ValidateLicense() As LicenseValidationResult
			'Get License
			Dim calsLicensed As Integer = ClientLicenseChecker.Instance.GetMaxModuleCalsByBusinessObject(Nortavex.Business.Constants.Connectivity.Objects.ExchangeWebServicesConnector.Id)

			'Get Usage
			Dim calsSQL As String = String.Format("SELECT COUNT(*)
FROM terpExternalConnectors
JOIN terpExternalConnectorsExchange ON ExternalConnectorExchange_ID = ExternalConnector_ID
JOIN terpExternalConnectorsUsers ON ExternalConnectorUser_ExternalConnector_ID = ExternalConnector_ID
WHERE ExternalConnectorUser_Active = 1
AND ExternalConnectorUser_BOID = {0}
AND ExternalConnector_Code = 'Exchange2010' AND ExternalConnector_Active = 1", Nortavex.Business.Constants.Connectivity.Objects.ExchangeWebServicesConnectorAccount.Id)
			' The count takes active user rows on active connectors with code 'Exchange2010' that
			' also have an Exchange detail row. It filters on the account business object id,
			' while the cap above is looked up by the connector business object id.
			Dim calsUsed As Integer = CInt(Portal.GetSQLValue(calsSQL))

			Dim moduleId As Integer = ClientLicenseChecker.Instance.GetModuleByBusinessObject(Nortavex.Business.Constants.Connectivity.Objects.ExchangeWebServicesConnector.Id)

			Return New LicenseValidationResult(calsLicensed, calsUsed, moduleId, ClientLicenseChecker.Instance.GetModuleName(moduleId))
		End Function

		''' <summary>
		''' This is an immutable snapshot. For example, licensed 10 and used 12 are both stored as
		''' they are and nothing is compared here.
		''' </summary>
		Public Class LicenseValidationResult
			Public ReadOnly Property LicensedCalCount As Integer
			Public ReadOnly Property UsedCalCount As Integer
			Public ReadOnly Property ModuleId As Integer
			Public ReadOnly Property ModuleName As String

			Public Sub New(licensedCals As Integer, usedCals As Integer, moduleId As Integer, moduleName As String)
				Me._LicensedCalCount = licensedCals
				Me._UsedCalCount = usedCals
				Me._ModuleId = moduleId
				Me._ModuleName = moduleName
			End Sub

		End Class
	End Class
End Namespace
