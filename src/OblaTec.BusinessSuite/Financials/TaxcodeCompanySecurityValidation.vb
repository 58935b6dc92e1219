' Supplies tax-code-specific SQL fragments to the CompanySecurityValidation base, appended to its
' m_Query, with OwnerId as the tax code being checked. AppendDependentTables defines four named
' subqueries of items linked to the tax code, each yielding Item_ID and ItemSecurityActive.
' AppendLessRestrictive selects the tax code's own financial account, AppendMoreRestrictive the
' union of the other three, and AppendOwnerSecurityActive tests the tax code's filter flag.
Namespace Financials

    Public Class TaxcodeCompanySecurityValidation : Inherits CompanySecurityValidation

        Public Sub New(ownerId As Long)
            MyBase.New(ownerId)
        End Sub

        Public Sub New(biOwner As BW2Browser.BusinessObjects.BusinessItem)
            MyBase.New(biOwner)
        End Sub

        ''' <summary>
        ''' Read from the owner item. When it has no value, AppendDependentTables falls back to
        ''' reading the stored column by subquery.
        ''' </summary>
        Private ReadOnly Property FinancialAccountId As Long?
            Get
                Return GetOwnerPropertyInt64Value("Taxcode_FinancialAccount_ID")
            End Get
        End Property

        Protected Overrides ReadOnly Property SecurityActive As Boolean?
            Get
                Return GetOwnerPropertyBooleanValue("Taxcode_CompanyRelationFilterActive")
            End Get
        End Property

        Protected Overrides Sub AppendDependentTables()

            ' Each fragment starts with a comma, so it must follow a WITH clause and earlier
            ' subquery already in m_Query.
            m_Query.AppendLine(", tDefaultTaxFinancialAccounts AS (")
            m_Query.AppendLine("SELECT FinancialAccount_ID AS Item_ID, FinancialAccount_ItemSecurityActive AS ItemSecurityActive FROM terpFinancialAccounts")
            m_Query.Append("WHERE FinancialAccount_Default_TaxCode_ID = ").Append(OwnerId).AppendLine()
            m_Query.AppendLine(")")

            m_Query.AppendLine(", tFinancialAccounts AS (")
            m_Query.AppendLine("SELECT FinancialAccount_ID AS Item_ID, FinancialAccount_ItemSecurityActive AS ItemSecurityActive")
            m_Query.AppendLine("FROM terpFinancialAccounts")
            m_Query.Append("WHERE FinancialAccount_ID = ")
            If FinancialAccountId.HasValue Then
                m_Query.Append(FinancialAccountId.Value)
            Else
                m_Query.Append("(SELECT Taxcode_FinancialAccount_ID FROM terpTaxcodes WHERE Taxcode_ID = ")
                m_Query.Append(OwnerId).Append(")")
            End If
            m_Query.AppendLine()
            m_Query.AppendLine(")")

            m_Query.AppendLine(", tProducts AS (")
            m_Query.AppendLine("SELECT DISTINCT Product_ID AS Item_ID, Product_ItemSecurityActive AS ItemSecurityActive FROM terpProductsVariantsPrizes")
            m_Query.AppendLine("JOIN terpProductsVariants ON ProductVariant_ID = ProductVariantPrize_ID")
            ' COALESCE maps a variant to its parent product, or to itself when it has none.
            ' DISTINCT keeps one row per product even when several prices use the tax code.
            m_Query.AppendLine("JOIN terpProducts ON Product_ID=COALESCE(ProductVariant_Product_ID,ProductVariant_ID)")
            m_Query.Append("WHERE ProductVariantPrize_Sales_Taxcode_ID = ").Append(OwnerId)
            m_Query.Append(" OR ProductVariantPrize_Purchase_Taxcode_ID = ").Append(OwnerId).AppendLine()
            m_Query.AppendLine(")")

            m_Query.AppendLine(", tAccounts AS (")
            m_Query.Append("SELECT Account_ID AS Item_ID, Account_ItemSecurityActive AS ItemSecurityActive FROM terpAccounts WHERE Account_Sales_Taxcode_ID = ").Append(OwnerId)
            m_Query.Append(" OR Account_Purchase_Taxcode_ID = ").Append(OwnerId).AppendLine()
            m_Query.AppendLine(")")

        End Sub

        Protected Overrides Sub AppendLessRestrictive()
            m_Query.AppendLine("SELECT Item_ID, ItemSecurityActive FROM tFinancialAccounts")
        End Sub

        Protected Overrides Sub AppendMoreRestrictive()
            m_Query.AppendLine("SELECT Item_ID, ItemSecurityActive FROM tDefaultTaxFinancialAccounts")
            ' UNION drops rows repeated across the three sets.
            m_Query.AppendLine("UNION")
            m_Query.AppendLine("SELECT Item_ID, ItemSecurityActive FROM tProducts")
            m_Query.AppendLine("UNION")
            m_Query.AppendLine("SELECT Item_ID, ItemSecurityActive FROM tAccounts")
        End Sub

        Protected Overrides Sub AppendOwnerSecurityActive()
            ' Yields a boolean SQL expression that is true only when the stored tax code has its
            ' company filter flag set to 1.
            m_Query.Append("EXISTS (SELECT 1 FROM terpTaxcodes WHERE Taxcode_CompanyRelationFilterActive = 1 AND Taxcode_ID = ").Append(OwnerId).Append(")")
        End Sub

    End Class
End Namespace
