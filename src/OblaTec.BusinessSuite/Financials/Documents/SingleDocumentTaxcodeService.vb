' Picks the tax code and accounting side for a single financial document from its credit and debit
' financial accounts. GetTaxcodeByFinancialAccounts handles missing accounts first. It then loads
' both accounts in one query through the Portal and returns a SingleDocumentTax. An account allows
' tax if it is a revenue or expense account or has its tax-posting flag set. When neither account
' gives a default tax code, GetTaxcodeAccountingSide ranks the two accounts with GetPriority to
' choose the side.
Imports OblaTec.BW2Browser
Imports Nortavex.BW2Client.Extensions
Imports Nortavex.Business.Constants.Finance
Namespace Financials.Documents
Public Class SingleDocumentTaxcodeService
    Public Class SingleDocumentTax
        Public Property TaxCodeId As Long
        Public Property AccountingSideId As Long
        Public Property IsTaxAllowed As Boolean
        ''' <summary>
        ''' A not-allowed result leaves TaxCodeId and AccountingSideId at 0.
        ''' </summary>
        Public Shared Function GetTaxNotAllowed() As SingleDocumentTax
            Return New SingleDocumentTax With {.IsTaxAllowed = False}
        End Function
        Public Shared Function GetTax(taxCodeId As Long, sideId As Long) As SingleDocumentTax
            Return New SingleDocumentTax With {.TaxCodeId = taxCodeId, .AccountingSideId = sideId, .IsTaxAllowed = True}
        End Function
    End Class
    ''' <summary>
    ''' Values read from one terpFinancialAccounts row, with AllowsTax derived from the type and the
    ''' tax-posting flag.
    ''' </summary>
    Private Class FinancialAccountInfo
        Public Id As Long
        Public DefaultTaxcodeId As Long
        Public TypeId As Long
        Public AllowsTax As Boolean
    End Class

    Private _Portal As Portal
    Private ReadOnly Property Portal As Portal
        Get
            Return _Portal
        End Get
    End Property
    Public Sub New(portal As Portal)
        _Portal = portal
    End Sub
    Public Function GetTaxcodeByFinancialAccounts(creditFinancialAccountId As Long, debitFinancialAccountId As Long) As SingleDocumentTax
        ' An id of 0 means no account was given. With only one account, no query is run and the
        ' side is that account's side, with tax code 0.
        If creditFinancialAccountId = 0 AndAlso debitFinancialAccountId = 0 Then
            Return SingleDocumentTax.GetTaxNotAllowed()
        End If
        If debitFinancialAccountId = 0 Then
            Return SingleDocumentTax.GetTax(0, Nortavex.Business.Constants.Finance.Dimensions.AccountingSideCredit.Id)
        End If
        If creditFinancialAccountId = 0 Then
            Return SingleDocumentTax.GetTax(0, Nortavex.Business.Constants.Finance.Dimensions.AccountingSideDebit.Id)
        End If

        Dim sql = String.Format("SELECT FinancialAccount_ID, FinancialAccount_Type_Dimension_ID, FinancialAccount_Default_Taxcode_ID
, FinancialAccount_TaxPosting
FROM terpFinancialAccounts
WHERE FinancialAccount_ID IN ({0}, {1})", creditFinancialAccountId, debitFinancialAccountId.ToString())

        ' Each column is converted with CType and CBool, so these conversions decide what happens
        ' when a column value cannot be converted.
        Dim accounts As List(Of FinancialAccountInfo) = Portal.GetTable(sql).GetTableRows().Select(
            Function(r As ITableRow)
                Dim typeId = CType(r("FinancialAccount_Type_Dimension_ID"), Long)
                Return New FinancialAccountInfo With {
                    .Id = CType(r("FinancialAccount_ID"), Long),
                    .DefaultTaxcodeId = CType(r("FinancialAccount_Default_Taxcode_ID"), Long),
                    .TypeId = typeId,
                    .AllowsTax = typeId = Nortavex.Business.Constants.Finance.Dimensions.FinancialAccountTypeRevenue.Id OrElse typeId = Nortavex.Business.Constants.Finance.Dimensions.FinancialAccountTypeExpense.Id OrElse CBool(r("FinancialAccount_TaxPosting"))
                    }
            End Function).ToList()
        ' Single throws unless exactly one loaded row has the id, so an id with no row fails the
        ' call. Equal credit and debit ids match the same row for both.
        Dim creditAccount = (From f As FinancialAccountInfo In accounts Where f.Id = creditFinancialAccountId).Single()
        Dim debitAccount = (From f As FinancialAccountInfo In accounts Where f.Id = debitFinancialAccountId).Single()

        ' Both accounts allowing tax, for example a revenue and an expense account, gives a no-tax
        ' result before any default tax code is checked.
        If creditAccount.AllowsTax And debitAccount.AllowsTax Then
            Return SingleDocumentTax.GetTaxNotAllowed()
        End If

        ' The debit default wins over the credit default. Debit default 5 and credit default 7
        ' give tax code 5 on the debit side.
        If debitAccount.DefaultTaxcodeId <> 0 Then
            Return SingleDocumentTax.GetTax(debitAccount.DefaultTaxcodeId, Nortavex.Business.Constants.Finance.Dimensions.AccountingSideDebit.Id)
        End If
        If creditAccount.DefaultTaxcodeId <> 0 Then
            Return SingleDocumentTax.GetTax(creditAccount.DefaultTaxcodeId, Nortavex.Business.Constants.Finance.Dimensions.AccountingSideCredit.Id)
        End If

        Return SingleDocumentTax.GetTax(0, GetTaxcodeAccountingSide(creditAccount, debitAccount))
    End Function
    ''' <summary>
    ''' Returns the side of the higher-ranked account, or 0 on a tie. A credit asset account (1)
    ''' against a debit account of another type (0) gives the credit side.
    ''' </summary>
    Private Function GetTaxcodeAccountingSide(creditFinancialAccount As FinancialAccountInfo, debitFinancialAccount As FinancialAccountInfo) As Long
        Dim debitPriority As Integer = GetPriority(debitFinancialAccount)
        Dim creditPriority As Integer = GetPriority(creditFinancialAccount)
        If creditPriority > debitPriority Then
            Return Nortavex.Business.Constants.Finance.Dimensions.AccountingSideCredit.Id
        End If
        If creditPriority < debitPriority Then
            Return Nortavex.Business.Constants.Finance.Dimensions.AccountingSideDebit.Id
        End If
        Return 0
    End Function
    ''' <summary>
    ''' The tax check comes first, so an asset account that allows tax ranks 2, not 1.
    ''' </summary>
    Private Function GetPriority(financialAccount As FinancialAccountInfo) As Integer
        If financialAccount.AllowsTax Then
            Return 2
        End If
        If financialAccount.TypeId = Nortavex.Business.Constants.Finance.Dimensions.FinancialAccountTypeAsset.Id Then
            Return 1
        End If
        Return 0
    End Function
End Class
End Namespace
