' Manages a product variant's warehouse relation: a new record is prefilled with the current
' user's company and site when the company selector is enabled. Before saving, it refuses a second
' record for the same variant, company and site.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Products
	Public Class ProductWarehouseRelation
		Inherits BusinessSuiteBase
		Protected Overrides Sub OnLayoutComplete()
			MyBase.OnLayoutComplete()
			' Records that already have an ID keep their stored company and site; only new ones
			' are prefilled.
			If Me.ID <> 0 Then
				Return
			End If
			If KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance.Enabled = False Then
				Return
			End If
			Dim currComp As KnowledgeDesktopUtils.CurrentCompanySelectorCache = KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance
			Dim i_CurrentCompanyId As Integer = currComp.CurrentUserCompany
			Dim i_CurrentCompanySite As Integer = currComp.CurrentUserCompanySite
			Me.Properties("ProductVariantWarehouse_Company_ID").Value = i_CurrentCompanyId
			Me.Properties("ProductVariantWarehouse_CompanySite_ID").Value = i_CurrentCompanySite
		End Sub
		Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
			MyBase.OnBeforeSave(Cancel)
			If Cancel Then Return
			Dim i_CompanyId As Long = CLng(Me.Properties("ProductVariantWarehouse_Company_ID").Value)
			Dim i_CompanySiteId As Long = CLng(Me.Properties("ProductVariantWarehouse_CompanySite_ID").Value)
			Dim i_ArticleID As Long = CLng(Me.Properties("ProductVariantWarehouse_ProductVariant_ID").Value)
			' If the variant, company or site is 0, the duplicate check is skipped and the save
			' goes ahead.
			If i_CompanyId = 0 OrElse i_CompanySiteId = 0 OrElse i_ArticleID = 0 Then
				Return
			End If

			Dim SqlStmnt As String = "SELECT COUNT(*) FROM twofProductsVariantsWarehouses WHERE"
			SqlStmnt += " ProductVariantWarehouse_ProductVariant_ID = " & i_ArticleID
			SqlStmnt += " AND ProductVariantWarehouse_Company_ID = " & i_CompanyId
			SqlStmnt += " AND ProductVariantWarehouse_CompanySite_ID = " & i_CompanySiteId
			' Excluding this record's own ID stops an existing record from matching itself when it
			' is saved again.
			SqlStmnt += " AND ProductVariantWarehouse_ID <> " & Me.ID

			Dim RecordCount As Integer = CInt(Portal.GetSQLValue(SqlStmnt))
			If RecordCount > 0 Then
				' Any other match cancels the save. Example: variant 10 with company 1 and site 2
				' already stored under another ID gives a count of 1, so the exception is thrown.
				Throw New BW2Browser.BusinessObjects.BW2CancelledException("DefaultWarehouseForSiteExists", Nothing)
			End If
		End Sub
	End Class
End Namespace
