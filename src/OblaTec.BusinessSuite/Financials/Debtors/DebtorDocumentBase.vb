' Stops debtor documents from being saved into, or moved out of, a posting period that is closed
' for debtors. It also narrows the company and site lookups to debtor-enabled active companies,
' and it writes a new bank account currency rate together with the document's other rates. The
' save check runs twice. It first tests the document's current date, company and site, and then,
' for a stored document whose date, company or site changed, it tests the original values. Every
' field is addressed as Prefix plus a fixed name, so derived document types share these rules.
Option Explicit On
Option Strict On

Imports System.Collections.Generic
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.SearchObjects
Imports Nortavex
Imports Nortavex.Business.Sales
Imports Nortavex.Business.Finance
Imports Nortavex.Business.ArticleManagement
Imports Nortavex.Business.FinancialAccountManagement
Imports Nortavex.Business
Imports Nortavex.Business.Finance.PostingPeriod

Namespace Financials.Debtors
    Public Class DebtorDocumentBase
        Inherits Sales.Documents.DocumentBase
#Region " Overrides "
        Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
            ' The base check runs first, and if it sets Cancel, both posting period checks below
            ' are skipped.
            MyBase.OnBeforeSave(Cancel)
            If (Not Cancel) Then
                ' A new document (ID = 0) is checked every time, and a stored one only when one of
                ' these five fields changed.
                If ID = 0 OrElse Properties(Prefix + "Document_Date").HasChanged OrElse
                   Properties(Prefix + "Document_Company_ID").HasChanged OrElse
                   Properties(Prefix + "Document_CompanySite_ID").HasChanged OrElse
                   Properties(Prefix + "Document_Status_Dimension_ID").HasChanged OrElse
                   Properties(Prefix + "Document_Edit_Status_Dimension_ID").HasChanged Then

                    Dim postingPeriodService As IPostingPeriodPermissionService = ContainerFactory.GetItem(Of IPostingPeriodPermissionService)()
                    ' The permission is checked against the current values, so the target period
                    ' of the save must be open for debtors.
                    If Not postingPeriodService.HasPermission(PostingPeriodPermissions.Debtors, Me.DocumentDate, Me.CompanyId, Me.CompanySiteId) Then
                        ' The save is stopped by throwing with the message key, not by setting
                        ' Cancel.
                        Throw New OblaTec.BW2Browser.BusinessObjects.BW2CancelledException("NoBookingCauseOfLimitation")
                    End If
                End If

            End If
            'can't change Date or Company: check original value
            If (Not Cancel AndAlso ID <> 0) Then
                ' Status fields are left out here because they do not move the document to another
                ' period or company. For example, a document moved from a closed month to an open
                ' month passes the first check but fails this one.
                If Properties(Prefix + "Document_Date").HasChanged OrElse
                     Properties(Prefix + "Document_Company_ID").HasChanged OrElse
                     Properties(Prefix + "Document_CompanySite_ID").HasChanged Then

                    Dim postingPeriodService As IPostingPeriodPermissionService = ContainerFactory.GetItem(Of IPostingPeriodPermissionService)()
                    ' The original values are converted with CType, so a Nothing original becomes
                    ' the default date or 0.
                    If Not postingPeriodService.HasPermission(PostingPeriodPermissions.Debtors,
                            CType(Properties(Prefix + "Document_Date").OriginalValue, Date),
                            CType(Properties(Prefix + "Document_Company_ID").OriginalValue, Long),
                            CType(Properties(Prefix + "Document_CompanySite_ID").OriginalValue, Long)) Then

                        Throw New OblaTec.BW2Browser.BusinessObjects.BW2CancelledException("NoBookingCauseOfLimitation")
                    End If
                End If

            End If
        End Sub
#End Region

#Region "Methods"
        ''' -------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' assigns the bank account currency rate.
        ''' </summary>
        ''' <param name="rate">the bank account currency rate.</param>
        ''' <exception cref="InvalidOperationException">Thrown when an Invalid Operation error condition occurs.</exception>
        ''' -------------------------------------------------------------------------------------------------
        Public Sub AssignBankAccountCurrencyRate(ByVal rate As Decimal)
            ' A document type without a bank account rate field gets InvalidOperationException
            ' instead of a silent no-op.
            If Not Properties.Exists(Prefix + "DocumentItem_FAC_CurrencyRate") Then
                Throw New InvalidOperationException("Business object " + BusinessObject.CurrentCaption + " doesn't have bank account currency rate field to be assigned.")
            End If
            Dim currencyCalculator = ContainerFactory.GetItem(Of ICurrencyCalculator)()
            ' Holds a snapshot of all current rates and currency ids, so the rate object can work
            ' with the full set of currencies.
            Dim documentCurrencyRates As New Nortavex.Business.Finance.CurrencyRate.DocumentCurrencyRates(
                Properties(Prefix + "Document_Input_CurrencyRate").ValueAsDecimal, Properties(Prefix + "Document_CC_CurrencyRate").ValueAsDecimal,
                Properties(Prefix + "Document_FAC_CurrencyRate").ValueAsDecimal, Properties(Prefix + "Document_CurrencyRate").ValueAsDecimal,
                Properties(Prefix + "DocumentItem_FAC_CurrencyRate").ValueAsDecimal, Properties(Prefix + "Document_CC_Currency_ID").ValueAsInt64,
                Properties(Prefix + "Document_FAC_Currency_ID").ValueAsInt64, Properties(Prefix + "Document_Currency_ID").ValueAsInt64,
                Properties(Prefix + "DocumentItem_FAC_Currency_ID").ValueAsInt64)
            ' The five values read back below come from this object after it applied the new rate.
            ' They are written as one set rather than field by field.
            documentCurrencyRates.SetBankAccountCurrencyRate(rate, currencyCalculator)
            Dim currencyRatesToBeAssigned As New List(Of (String, Decimal)) From {
                (Prefix + "Document_Input_CurrencyRate", documentCurrencyRates.InputCurrencyRate),
                (Prefix + "Document_CC_CurrencyRate", documentCurrencyRates.CompanyCurrencyRate),
                (Prefix + "Document_CurrencyRate", documentCurrencyRates.DocumentCurrencyRate),
                (Prefix + "Document_FAC_CurrencyRate", documentCurrencyRates.FinancialAccountCurrencyRate),
                (Prefix + "DocumentItem_FAC_CurrencyRate", documentCurrencyRates.BankAccountCurrencyRate)
            }
            ' The pairs are written through the inherited AssignRates, keyed by the prefixed field
            ' name.
            AssignRates(currencyRatesToBeAssigned)
        End Sub
        Protected Overrides Sub SetUserValidationRulesSQL()
            MyBase.SetUserValidationRulesSQL()
            ' Companies are limited to those allowed for the Debtors role and still active.
            Properties(Prefix + "Document_Company_ID").UserValidationRuleSQL = "([{SQLTemplate.Company.WhereAllowROLE(ROLE=Debtors)}]) AND Company_Active = 1"

            Dim companyIdPropertyName As String = Prefix + "Document_Company_ID"
            ' When no company is chosen ([{...}] = 0), any allowed site passes. Otherwise only
            ' sites of that company pass. In both cases the owning company must be active.
            Properties(Prefix + "Document_CompanySite_ID").UserValidationRuleSQL =
                "([{" & companyIdPropertyName & "}]=0 OR CompanySite_Company_ID = [{" & companyIdPropertyName & "}]) AND " +
                "([{SQLTemplate.CompanySite.WhereAllowROLE(ROLE=Debtors)}]) AND " +
                "EXISTS (SELECT 1 FROM terpCompanies WHERE Company_Active = 1 AND Company_ID = CompanySite_Company_ID)"
        End Sub
#End Region

    End Class
End Namespace
