' Builds the account-specific parts of a SQL query in the inherited m_Query, covering the items an
' account links to: financial accounts, tax codes, the purchase product and the sales bank
' account. Each part uses an ID read from the owner item when one is returned. When the read gives
' Nothing, it uses a subquery on the stored terpAccounts row for OwnerId instead. The CTE names
' written by AppendDependentTables are the ones AppendLessRestrictive selects from, so the two
' must change together.
Namespace Accounts
	''' <summary>Validates assigned items of the account itself.</summary>
	Public Class AccountCompanySecurityValidation
		Inherits CompanySecurityValidation

		''' <summary>
		''' These are the same seven owner columns the getters below read, and
		''' ValidationRelevantFieldNames hands them back.
		''' </summary>
		Private Shared ReadOnly RelevantPropertyNames As String() = New String() {
			"Account_Sales_BankAccount_ID",
			"Account_Purchase_Product_ID",
			"Account_Sales_FinancialAccount_ID",
			"Account_Purchase_FinancialAccount_ID",
			"Account_Sales_Taxcode_ID",
			"Account_Purchase_Taxcode_ID",
			"Account_ItemSecurityActive"
			}

		''' <summary>Initializes a new instance of the <see cref="AccountCompanySecurityValidation"/> class.</summary>
		''' <param name="ownerId">The BOID of the business object which general item security setting shall be validated</param>
		Public Sub New(ownerId As Long)
			MyBase.New(ownerId)
		End Sub

		''' <summary>Initializes a new instance of the <see cref="AccountCompanySecurityValidation"/> class.</summary>
		''' <param name="biOwner">The business item which general item security setting shall be validated</param>
		Public Sub New(biOwner As OblaTec.BW2Browser.BusinessObjects.BusinessItem)
			MyBase.New(biOwner)
		End Sub

		Private ReadOnly Property SalesBankAccountId As Long?
			Get
				Return GetOwnerPropertyInt64Value("Account_Sales_BankAccount_ID")
			End Get
		End Property

		Private ReadOnly Property PurchaseProductId As Long?
			Get
				Return GetOwnerPropertyInt64Value("Account_Purchase_Product_ID")
			End Get
		End Property

		''' <summary>
		''' The sales and purchase IDs come back in one sequence. Nothing makes
		''' AppendDependentTables join through terpAccounts instead.
		''' </summary>
		Private ReadOnly Property FinancialAccountIds As IEnumerable(Of Long)
			Get
				Return GetOwnerPropertyInt64Values(
					"Account_Sales_FinancialAccount_ID",
					"Account_Purchase_FinancialAccount_ID")
			End Get
		End Property

		Private ReadOnly Property TaxcodeIds As IEnumerable(Of Long)
			Get
				Return GetOwnerPropertyInt64Values(
					"Account_Sales_Taxcode_ID",
					"Account_Purchase_Taxcode_ID")
			End Get
		End Property

		Protected Overrides ReadOnly Property SecurityActive As Boolean?
			Get
				Return GetOwnerPropertyBooleanValue("Account_ItemSecurityActive")
			End Get
		End Property

		''' <summary>
		''' Each CTE starts with a comma because it continues a WITH list begun outside this class.
		''' With financial account IDs 5 and 9, the first CTE ends in WHERE FinancialAccount_ID IN
		''' (5,9). With Nothing, it joins terpAccounts on either account column for OwnerId.
		''' </summary>
		Protected Overrides Sub AppendDependentTables()
			m_Query.AppendLine(", tFinancialAccounts AS (")
			m_Query.AppendLine("SELECT FinancialAccount_ID AS Item_ID, FinancialAccount_ItemSecurityActive AS ItemSecurityActive")
			Dim ids As IEnumerable(Of Long) = FinancialAccountIds
			If ids IsNot Nothing Then
				m_Query.AppendLine("FROM terpFinancialAccounts")
				m_Query.Append("WHERE FinancialAccount_ID IN (").Append(String.Join(",", ids)).Append(")")
			Else
				m_Query.AppendLine("FROM terpAccounts")
				m_Query.AppendLine("JOIN terpFinancialAccounts ON FinancialAccount_ID IN (Account_Sales_FinancialAccount_ID, Account_Purchase_FinancialAccount_ID)")
				m_Query.Append("WHERE Account_ID = ").Append(OwnerId)
			End If
			m_Query.Append(")")

			m_Query.AppendLine(", tTaxcodes AS (")
			' Tax codes expose Taxcode_CompanyRelationFilterActive under the shared
			' ItemSecurityActive alias so the UNION in AppendLessRestrictive lines up column for
			' column.
			m_Query.AppendLine("SELECT Taxcode_ID AS Item_ID, Taxcode_CompanyRelationFilterActive AS ItemSecurityActive")
			ids = TaxcodeIds
			If ids IsNot Nothing Then
				m_Query.AppendLine("FROM terpTaxcodes")
				m_Query.Append("WHERE Taxcode_ID IN (").Append(String.Join(",", ids)).Append(")")
			Else
				m_Query.AppendLine("FROM terpAccounts")
				m_Query.AppendLine("JOIN terpTaxcodes ON Taxcode_ID IN (Account_Sales_Taxcode_ID, Account_Purchase_Taxcode_ID)")
				m_Query.Append("WHERE Account_ID = ").Append(OwnerId)
			End If
			m_Query.Append(")")

			m_Query.AppendLine(", tPurchaseProduct AS (")
			m_Query.AppendLine("SELECT Product_ID AS Item_ID, Product_ItemSecurityActive AS ItemSecurityActive FROM terpProducts ")
			m_Query.Append("WHERE Product_ID = ")

			' A known product ID is written inline. Otherwise a scalar subquery takes it from the
			' account row, so the CTE matches no row when that column is NULL.
			Dim productID As Long? = PurchaseProductId
			If productID IsNot Nothing Then
				m_Query.Append(productID.Value)
			Else
				m_Query.Append("(SELECT Account_Purchase_Product_ID FROM terpAccounts WHERE Account_ID = ")
				m_Query.Append(OwnerId).Append(")")
			End If
			m_Query.AppendLine()
			m_Query.AppendLine(")")
		End Sub

		''' <summary>
		''' UNION removes duplicate (Item_ID, ItemSecurityActive) pairs across the three CTEs.
		''' </summary>
		Protected Overrides Sub AppendLessRestrictive()
			m_Query.AppendLine("SELECT Item_ID, ItemSecurityActive FROM tFinancialAccounts")
			m_Query.AppendLine("UNION")
			m_Query.AppendLine("SELECT Item_ID, ItemSecurityActive FROM tTaxcodes")
			m_Query.AppendLine("UNION")
			m_Query.AppendLine("SELECT Item_ID, ItemSecurityActive FROM tPurchaseProduct")
		End Sub

		Protected Overrides Sub AppendMoreRestrictive()
			' WHERE 1 = 0 returns no rows but keeps the two-column shape, so accounts add nothing
			' to this set.
			m_Query.AppendLine("SELECT 0 AS Item_ID, 0 AS ItemSecurityActive FROM tbw2Items WHERE 1 = 0")
		End Sub

		Protected Overrides Sub AppendOwnerSecurityActive()
			' This emits a boolean SQL condition rather than a row set. It is true only when the
			' stored account row has Account_ItemSecurityActive = 1.
			m_Query.Append("EXISTS (SELECT 1 FROM terpAccounts WHERE Account_ItemSecurityActive = 1 AND Account_ID = ").Append(OwnerId).AppendLine(")")
		End Sub

		''' <summary>
		''' Yields the sales bank account with its company. An inline ID skips the account join.
		''' </summary>
		Protected Overrides Sub AppendWithCompanyAssignment()
			m_Query.AppendLine("SELECT BankAccount_ID AS Item_ID, BankAccount_Company_ID AS Company_ID")
			Dim bankAccountId As Long? = SalesBankAccountId
			If bankAccountId IsNot Nothing Then
				m_Query.Append("FROM terpBankAccounts WHERE BankAccount_ID = ").Append(bankAccountId.Value)
			Else
				m_Query.AppendLine("FROM terpAccounts")
				m_Query.AppendLine("JOIN terpBankAccounts ON BankAccount_ID = Account_Sales_BankAccount_ID")
				m_Query.AppendLine("WHERE Account_ID = ").Append(OwnerId)
			End If
			m_Query.AppendLine()
		End Sub

		Protected Overrides ReadOnly Property ValidationRelevantFieldNames As IEnumerable(Of String)
			Get
				Return RelevantPropertyNames
			End Get
		End Property

	End Class
End Namespace
