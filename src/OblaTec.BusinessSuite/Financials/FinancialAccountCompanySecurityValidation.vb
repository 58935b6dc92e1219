' Supplies the financial-account parts of a company security check as SQL text appended to the
' inherited m_Query. AppendDependentTables adds named subqueries for the account's default tax
' code, the tax codes, the products reached through variant prices, and the customer accounts that
' use it. The less and more restrictive parts select from those subqueries.
' AppendWithCompanyAssignment lists companies tied to the account through security-active account
' charts or direct company links. Every fragment is filtered by OwnerId.
Option Explicit On
Option Strict On

Imports OblaTec.BW2Browser.BusinessObjects

Namespace Financials

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' valiadtes the company security of a financial account.
    ''' </summary>
    ''' -------------------------------------------------------------------------------------------------
    Public Class FinancialAccountCompanySecurityValidation : Inherits CompanySecurityValidation
#Region "constructor"
        ''' -------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Initializes a new instance of the <see cref="FinancialAccountCompanySecurityValidation"/> class.
        ''' </summary>
        ''' <param name="ownerId">the owning financial account id.</param>
        ''' -------------------------------------------------------------------------------------------------
        Public Sub New(ByVal ownerId As Long)
            MyBase.New(ownerId)
        End Sub

        ''' -------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Initializes a new instance of the <see cref="FinancialAccountCompanySecurityValidation"/> class.
        ''' </summary>
        ''' <param name="biOwner">the owning financial account.</param>
        ''' -------------------------------------------------------------------------------------------------
        Public Sub New(ByVal biOwner As BusinessItem)
            MyBase.New(biOwner)
        End Sub
#End Region

#Region "private instant values"
        ''' -------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Gets the default tax code if defined.
        ''' </summary>
        ''' -------------------------------------------------------------------------------------------------
        Private ReadOnly Property DefaultTaxId() As Long?
            Get
                ' When this has no value, AppendDependentTables reads the default tax code from
                ' the stored account instead.
                Return GetOwnerPropertyInt64Value("FinancialAccount_Default_TaxCode_ID")
            End Get
        End Property
#End Region

#Region "protected overrides"
        ''' -------------------------------------------------------------------------------------------------
        ''' <inheritDoc/>
        ''' -------------------------------------------------------------------------------------------------
        Protected Overrides ReadOnly Property SecurityActive() As Boolean?
            Get
                ' Read from the owner's current property value, unlike AppendOwnerSecurityActive,
                ' which checks the stored row.
                Return GetOwnerPropertyBooleanValue("FinancialAccount_ItemSecurityActive")
            End Get
        End Property
        ''' -------------------------------------------------------------------------------------------------
        ''' <inheritDoc/>
        ''' -------------------------------------------------------------------------------------------------
        Protected Overrides Sub AppendDependentTables()
            ' The leading comma continues a WITH list already begun in m_Query, so this must run
            ' after that list has been opened.
            m_Query.AppendLine(", tDefaultTax AS (")
            m_Query.AppendLine("SELECT Taxcode_ID AS Item_ID, Taxcode_CompanyRelationFilterActive AS ItemSecurityActive FROM terpTaxcodes ")
            m_Query.Append("WHERE Taxcode_ID = ")
            ' For example, a default tax code 12 gives "WHERE Taxcode_ID = 12". Without a value, a
            ' subquery on the saved account supplies it.
            If DefaultTaxId.HasValue Then
                m_Query.Append(DefaultTaxId.Value)
            Else
                m_Query.Append("(SELECT FinancialAccount_Default_TaxCode_ID FROM terpFinancialAccounts WHERE FinancialAccount_ID = ").Append(OwnerId).Append(")")
            End If
            m_Query.AppendLine()
            m_Query.AppendLine(")")

            m_Query.AppendLine(", tTaxcodes AS (")
            m_Query.AppendLine("SELECT Taxcode_ID AS Item_ID, Taxcode_CompanyRelationFilterActive AS ItemSecurityActive")
            m_Query.AppendLine("FROM terpTaxcodes")
            ' These are tax codes that post to this financial account.
            m_Query.Append("WHERE Taxcode_FinancialAccount_ID = ").Append(OwnerId).AppendLine()
            m_Query.AppendLine(")")

            m_Query.AppendLine(", tProducts AS (")
            ' DISTINCT is needed because several price rows can lead to the same product. COALESCE
            ' maps a variant to its parent product, or to itself when it has none.
            m_Query.AppendLine("SELECT DISTINCT Product_ID AS Item_ID, Product_ItemSecurityActive AS ItemSecurityActive FROM terpProductsVariantsPrizes ")
            m_Query.AppendLine("JOIN terpProductsVariants ON ProductVariant_ID = ProductVariantPrize_ID")
            m_Query.AppendLine("JOIN terpProducts ON Product_ID=COALESCE(ProductVariant_Product_ID,ProductVariant_ID)")
            m_Query.Append("WHERE ProductVariantPrize_Sales_FinancialAccount_ID = ").Append(OwnerId)
            m_Query.Append(" OR ProductVariantPrize_Purchase_FinancialAccount_ID = ").Append(OwnerId).AppendLine()
            m_Query.AppendLine(")")

            m_Query.AppendLine(", tAccounts AS (")
            ' These are customer or supplier accounts that use this financial account for sales or
            ' purchase.
            m_Query.Append("SELECT Account_ID AS Item_ID, Account_ItemSecurityActive AS ItemSecurityActive FROM terpAccounts WHERE Account_Sales_FinancialAccount_ID = ").Append(OwnerId).Append(" OR Account_Purchase_FinancialAccount_ID = ").Append(OwnerId).AppendLine()
            m_Query.AppendLine(")")
        End Sub

        ''' -------------------------------------------------------------------------------------------------
        ''' <inheritDoc/>
        ''' -------------------------------------------------------------------------------------------------
        Protected Overrides Sub AppendLessRestrictive()
            ' The default tax code alone forms the less restrictive set.
            m_Query.AppendLine("SELECT Item_ID, ItemSecurityActive FROM tDefaultTax")
        End Sub

        ''' -------------------------------------------------------------------------------------------------
        ''' <inheritDoc/>
        ''' -------------------------------------------------------------------------------------------------
        Protected Overrides Sub AppendMoreRestrictive()
            ' UNION merges the three sets and drops duplicate rows.
            m_Query.AppendLine("SELECT Item_ID, ItemSecurityActive FROM tTaxcodes")
            m_Query.AppendLine("UNION")
            m_Query.AppendLine("SELECT Item_ID, ItemSecurityActive FROM tProducts")
            m_Query.AppendLine("UNION")
            m_Query.AppendLine("SELECT Item_ID, ItemSecurityActive FROM tAccounts")
        End Sub
        ''' -------------------------------------------------------------------------------------------------
        ''' <inheritDoc/>
        ''' -------------------------------------------------------------------------------------------------
        Protected Overrides Sub AppendOwnerSecurityActive()
            ' Tests the flag as saved in the database for this account id.
            m_Query.Append("EXISTS (SELECT 1 FROM terpFinancialAccounts WHERE FinancialAccount_ItemSecurityActive = 1 AND FinancialAccount_ID = ").Append(OwnerId).Append(")")
        End Sub

        ''' -------------------------------------------------------------------------------------------------
        ''' <inheritDoc/>
        ''' -------------------------------------------------------------------------------------------------
        Protected Overrides Sub AppendWithCompanyAssignment()
            ' Only charts with security active and a company set are counted. GROUP BY with MAX
            ' collapses several structure rows of one chart into a single row.
            m_Query.AppendLine("SELECT AccountChart_ID AS Item_ID, MAX(AccountChart_Company_ID) AS Company_ID FROM terpAccountCharts")
            m_Query.AppendLine("JOIN terpFinancialAccountsStructures ON FinancialAccountStructure_AccountChart_Dimension_ID = AccountChart_ID")
            m_Query.AppendLine("WHERE AccountChart_ItemSecurityActive = 1 AND AccountChart_Company_ID IS NOT NULL AND FinancialAccountStructure_FinancialAccount_ID = ").Append(OwnerId)
            m_Query.AppendLine("GROUP BY AccountChart_ID")
            m_Query.AppendLine("UNION")
            ' Direct company assignments of the account are added to the chart companies.
            m_Query.AppendLine("SELECT CompanyFinancialAccount_ID AS Item_ID, CompanyFinancialAccount_Company_ID AS Company_ID FROM terpCompaniesFinancialAccounts")
            m_Query.AppendLine("WHERE CompanyFinancialAccount_FinancialAccount_ID = ").Append(OwnerId)
        End Sub
#End Region
    End Class
End Namespace
