' A purchase credit note for creditors that adjusts entered amounts and narrows which companies
' and sites may be chosen. During validation, the invoice total and the rounding correction are
' rounded to the accounting precision of the document currency, or of the base currency when none
' is set. SQL rules limit company and site choices to active companies the user may use under the
' Creditors or Purchase role. New documents take their company and site from the session's company
' selector when it is enabled.
Imports NortaVex
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents
Imports OblaTec.BusinessSuite.Financials.Creditors
Imports Nortavex.Business


Namespace Purchase.Documents
    Public Class CreditNote
        Inherits CreditorDocumentBase

#Region " Overrides "

        ''' <summary>
        ''' NewValue is ByRef, so replacing it here changes the value the property receives. The
        ''' base validation runs first.
        ''' </summary>
        Protected Overrides Sub OnPropertyValidate(Sender As BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
            MyBase.OnPropertyValidate(Sender, NewValue, cancel)

            Select Case Sender.Name
                Case "PurchaseDocument_InvoiceTotal", "PurchaseDocument_AmountRoundingCorrection"
                    Dim amount As Decimal = CType(NewValue, Decimal)
                    ' A zero amount is left as entered. Any other amount is replaced by the
                    ' rounded value, but only when RoundAccountingAmount reports a nonzero
                    ' Difference.
                    If amount <> 0 Then
                        Dim roundingCurrencyId As Long = CurrencyId
                        ' A CurrencyId of 0 means no currency is set yet, so the base currency's
                        ' rounding applies instead.
                        If roundingCurrencyId = 0 Then
                            roundingCurrencyId = CurrencyCalculatorFactory.Instance.BaseCurrency.Id
                        End If
                        Dim roundedValue As RoundedAmount = CurrencyCalculatorFactory.Instance.RoundAccountingAmount(amount, roundingCurrencyId)
                        If roundedValue.Difference <> 0 Then
                            NewValue = roundedValue.Value
                        End If
                    End If

            End Select
        End Sub

        '''<summary> Set default values for some properties used in user validation rules sql, userproperties, etc. </summary>
        Protected Overrides Sub SetUserValidationRulesSQL()
            MyBase.SetUserValidationRulesSQL()
            Properties(Prefix & "Document_Company_ID").UserValidationRuleSQL = "([{SQLTemplate.Company.WhereAllowROLE(ROLE=Creditors)}] OR [{SQLTemplate.Company.WhereAllowROLE(ROLE=Purchase)}]) AND Company_Active = 1"
            Dim property_Document_Company_ID As String = Prefix & "Document_Company_ID"
            ' When the company property is 0, any site passes the company test. Otherwise the site
            ' must belong to the chosen company. In both cases the site's own company must be
            ' active.
            Properties(Prefix & "Document_CompanySite_ID").UserValidationRuleSQL = "([{" & property_Document_Company_ID & "}]=0 OR CompanySite_Company_ID = [{" & property_Document_Company_ID & "}]) AND ([{SQLTemplate.CompanySite.WhereAllowROLE(ROLE=Creditors)}] OR [{SQLTemplate.CompanySite.WhereAllowROLE(ROLE=Purchase)}]) AND EXISTS (SELECT 1 FROM terpCompanies WHERE Company_Active = 1 AND Company_ID = CompanySite_Company_ID)"
        End Sub

        Protected Overrides Sub SetDefaultValues()
            MyBase.SetDefaultValues()
            ' If there is a CompanySelector form in the current user session, then use its values for new items too.
            If KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance.Enabled Then
                With KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance
                    Dim company As Integer = .CurrentUserCompany
                    Dim companySite As Integer = .CurrentUserCompanySite
                    ' Company and site are checked independently, so the site can be preset even
                    ' when the company is not. Or evaluates both permission calls.
                    If .DoesUserHaveCompanyPermission(company, "Creditors") Or .DoesUserHaveCompanyPermission(company, "Purchase") Then
                        Properties(Prefix & "Document_Company_ID").Value = company
                    End If
                    If .DoesUserHaveCompanySitePermission(companySite, "Creditors") Or .DoesUserHaveCompanySitePermission(companySite, "Purchase") Then
                        Properties(Prefix & "Document_CompanySite_ID").Value = companySite
                    End If
                End With
            End If
        End Sub

#End Region

    End Class
End Namespace
