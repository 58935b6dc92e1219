' Supplies the product-specific SQL pieces and owner values for the company security check in the
' base class. Each override appends to the shared m_Query builder. Financial accounts and tax
' codes are collected as dependent items. Cost units that have a company give the company
' assignment. When the owner item holds the relevant IDs, they are written straight into the SQL.
' Otherwise they are looked up through the product's variants and variant prizes by owner ID.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database

Namespace Products

    Public Class ProductCompanySecurityValidation
        Inherits CompanySecurityValidation

        ''' <summary>
        ''' This list is exposed through ValidationRelevantFieldNames. It holds every owner property
        ''' read by the ID properties and by SecurityActive.
        ''' </summary>
        Private Shared ReadOnly RelevantPropertyNames() As String = {
            "ProductVariant_Sales_CostUnit_ID",
            "ProductVariant_Purchase_CostUnit_ID",
            "ProductVariantPrize_Sales_FinancialAccount_ID",
            "ProductVariantPrize_Purchase_FinancialAccount_ID",
            "ProductVariantPrize_Sales_Taxcode_ID",
            "ProductVariantPrize_Purchase_Taxcode_ID",
            "Product_ItemSecurityActive"
        }

        Public Sub New(ownerId As Int64)
            MyBase.New(ownerId)
        End Sub

        ''' <summary>
        ''' An owner that has Product_ID is a product, so its own ID becomes the owner ID. Otherwise
        ''' the owner is treated as a variant and its ProductVariant_Product_ID is used. If that
        ''' value is still an unresolved ResolveID, the owner ID is 0. The item is kept in m_biOwner
        ''' for the property helpers.
        ''' </summary>
        Public Sub New(biOwner As BusinessItem)
            MyBase.New(If(biOwner.Properties.Exists("Product_ID"), biOwner.ID, If(Not TypeOf (biOwner.Properties("ProductVariant_Product_ID").Value) Is ResolveID, biOwner.Properties("ProductVariant_Product_ID").ValueAsInt64, 0L)))

            Me.m_biOwner = biOwner
        End Sub

        ''' <summary>
        ''' Each property reads the sales and purchase IDs from the owner. A Nothing result makes
        ''' the Append methods fall back to a database lookup.
        ''' </summary>
        Private ReadOnly Property CostUnitIds As IEnumerable(Of Int64)
            Get
                Return GetOwnerPropertyInt64Values("ProductVariant_Sales_CostUnit_ID", "ProductVariant_Purchase_CostUnit_ID")
            End Get
        End Property

        Private ReadOnly Property FinancialAccountIds As IEnumerable(Of Int64)
            Get
                Return GetOwnerPropertyInt64Values("ProductVariantPrize_Sales_FinancialAccount_ID", "ProductVariantPrize_Purchase_FinancialAccount_ID")
            End Get
        End Property

        Private ReadOnly Property TaxcodeIds As IEnumerable(Of Int64)
            Get
                Return GetOwnerPropertyInt64Values("ProductVariantPrize_Sales_Taxcode_ID", "ProductVariantPrize_Purchase_Taxcode_ID")
            End Get
        End Property

        ''' <summary>
        ''' The value is nullable, so the owner may also leave the flag unset.
        ''' </summary>
        Protected Overrides ReadOnly Property SecurityActive As Boolean?
            Get
                Return GetOwnerPropertyBooleanValue("Product_ItemSecurityActive")
            End Get
        End Property

        ''' <summary>
        ''' Opens with a comma, so this code continues a WITH list that was started earlier. With
        ''' account IDs 5 and 7, the CTE filters on "FinancialAccount_ID IN (5,7)". Without IDs, it
        ''' joins prizes to variants on ProductVariant_ID = ProductVariantPrize_ID. That join covers
        ''' the owner whether it is a variant itself or the product of variants, and it matches
        ''' accounts through either the sales or the purchase column.
        ''' </summary>
        Protected Overrides Sub AppendDependentTables()
            Me.m_Query.AppendLine(", tFinancialAccounts AS (")
            Me.m_Query.AppendLine("SELECT FinancialAccount_ID AS Item_ID, FinancialAccount_ItemSecurityActive AS ItemSecurityActive")
            Dim accountIds As IEnumerable(Of Int64) = Me.FinancialAccountIds
            If accountIds IsNot Nothing Then
                Me.m_Query.AppendLine("FROM terpFinancialAccounts")
                Me.m_Query.Append("WHERE FinancialAccount_ID IN (").Append(String.Join(",", accountIds)).Append(")")
            Else
                Me.m_Query.AppendLine("FROM terpProductsVariantsPrizes")
                Me.m_Query.AppendLine("JOIN terpProductsVariants ON ProductVariant_ID = ProductVariantPrize_ID")
                Me.m_Query.AppendLine("JOIN terpFinancialAccounts ON FinancialAccount_ID IN (ProductVariantPrize_Sales_FinancialAccount_ID, ProductVariantPrize_Purchase_FinancialAccount_ID)")
                Me.m_Query.Append("WHERE ProductVariant_ID = ").Append(OwnerId).Append(" OR ProductVariant_Product_ID = ").Append(OwnerId)
            End If
            Me.m_Query.AppendLine(")")

            ' Tax codes use Taxcode_CompanyRelationFilterActive as their security flag. The lookup
            ' follows the same two paths as financial accounts.
            Me.m_Query.AppendLine(", tTaxcodes AS (")
            Me.m_Query.AppendLine("SELECT Taxcode_ID AS Item_ID, Taxcode_CompanyRelationFilterActive AS ItemSecurityActive")
            Dim taxIds As IEnumerable(Of Int64) = Me.TaxcodeIds
            If taxIds IsNot Nothing Then
                Me.m_Query.AppendLine("FROM terpTaxcodes")
                Me.m_Query.Append("WHERE Taxcode_ID IN (").Append(String.Join(",", taxIds)).Append(")")
            Else
                Me.m_Query.AppendLine("FROM terpProductsVariantsPrizes")
                Me.m_Query.AppendLine("JOIN terpProductsVariants ON ProductVariant_ID = ProductVariantPrize_ID")
                Me.m_Query.AppendLine("JOIN terpTaxcodes ON Taxcode_ID IN (ProductVariantPrize_Sales_Taxcode_ID, ProductVariantPrize_Purchase_Taxcode_ID)")
                Me.m_Query.Append("WHERE ProductVariant_ID = ").Append(OwnerId).Append(" OR ProductVariant_Product_ID = ").Append(OwnerId)
            End If
            Me.m_Query.AppendLine(")")
        End Sub

        ''' <summary>
        ''' The less restrictive set is the union of both CTEs. UNION removes rows that appear in
        ''' both.
        ''' </summary>
        Protected Overrides Sub AppendLessRestrictive()
            Me.m_Query.AppendLine("SELECT Item_ID, ItemSecurityActive FROM tFinancialAccounts")
            Me.m_Query.AppendLine("UNION")
            Me.m_Query.AppendLine("SELECT Item_ID, ItemSecurityActive FROM tTaxcodes")
        End Sub

        ''' <summary>
        ''' WHERE 1 = 0 yields no rows but keeps the two-column shape, so there are no more
        ''' restrictive items.
        ''' </summary>
        Protected Overrides Sub AppendMoreRestrictive()
            Me.m_Query.AppendLine("SELECT 0 AS Item_ID, 0 AS ItemSecurityActive FROM tbw2Items WHERE 1 = 0")
        End Sub

        ''' <summary>
        ''' Security counts as active for the owner only when a product row with this ID has its
        ''' flag set to 1.
        ''' </summary>
        Protected Overrides Sub AppendOwnerSecurityActive()
            Me.m_Query.AppendLine("EXISTS (SELECT 1 FROM terpProducts WHERE Product_ItemSecurityActive = 1 AND Product_ID = ").Append(OwnerId).Append(")")
        End Sub

        ''' <summary>
        ''' The OR in the fallback is wrapped in parentheses so that the trailing "AND
        ''' CostUnit_Company_ID IS NOT NULL" applies to the whole condition. In the ID-list branch,
        ''' that clause follows the IN list directly.
        ''' </summary>
        Protected Overrides Sub AppendWithCompanyAssignment()
            Me.m_Query.AppendLine("SELECT CostUnit_ID AS Item_ID, CostUnit_Company_ID AS Company_ID")
            Dim unitIds As IEnumerable(Of Int64) = Me.CostUnitIds
            If Me.CostUnitIds IsNot Nothing Then
                Me.m_Query.Append("FROM terpCostUnits WHERE CostUnit_ID IN (").Append(String.Join(",", unitIds)).Append(")")
            Else
                Me.m_Query.AppendLine("FROM terpProductsVariants")
                Me.m_Query.AppendLine("JOIN terpCostUnits ON CostUnit_ID IN (ProductVariant_Sales_CostUnit_ID, ProductVariant_Purchase_CostUnit_ID)")
                Me.m_Query.Append("WHERE (ProductVariant_ID = ").Append(OwnerId).Append(" OR ProductVariant_Product_ID = ").Append(OwnerId).Append(")")
            End If
            Me.m_Query.Append(" AND CostUnit_Company_ID IS NOT NULL")
            Me.m_Query.AppendLine()
        End Sub

        Protected Overrides ReadOnly Property ValidationRelevantFieldNames As IEnumerable(Of String)
            Get
                Return RelevantPropertyNames
            End Get
        End Property

    End Class

End Namespace
