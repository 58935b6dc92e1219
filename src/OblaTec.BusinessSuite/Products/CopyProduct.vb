' Runs a wizard that copies a product item together with a chosen set of related records. OnCreate
' derives the product type from the parent business object's GUID and creates one boolean guard
' property per entry of GuardPropertyName, taking value and editability from that type's defaults
' array. For BOM products, LoadData fills a tree grid with the source's bill-of-material
' hierarchy, and the grid's control events record the user's ticks in m_CheckedGridItems.
' OnCopyItem rejects a new code that is already in use, asks GetList for the copy steps and passes
' them to CopyItem as three parallel arrays. OnPropertiesCopied then blanks a few values on the
' copied item.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools

Namespace Products
	''' <summary>
	''' One copy step: a label, the guard property whose value decides the step, the GUID of the
	''' business object to copy, and a SQL condition that selects the source rows; OnCopyItem splits
	''' these into parallel arrays.
	''' </summary>
	Public Class CopyItemLine
		Public Comment As String
		Public Condition As String
		Public GuId As String
		Public Where As String
		Public Sub New(ByVal aComment As String, ByVal aCondition As String, ByVal aGuId As String, ByVal aWhere As String)
			Comment = aComment
			Condition = aCondition
			GuId = aGuId
			Where = aWhere
		End Sub
	End Class

	Public Class RestrictedProperty
		Public PropertyName As String
		Public Condition As String
		Public Sub New(ByVal propertyName As String, ByVal condition As String)
			Me.PropertyName = propertyName
			Me.Condition = condition
		End Sub
	End Class


	Public Class CopyProductWizard
		Inherits CopyWizardBase

		''' <summary>
		''' Declared WithEvents so LoadData handles its DataRefreshed event; it is assigned only in
		''' OnLayout and only for Bom products, so for other types it stays Nothing and the handler
		''' never runs.
		''' </summary>
		Private WithEvents tgBomLines As TreeGrid
		Private theProductType As ProductType
		''' <summary>
		''' IDs of the BOM lines ticked for copying. It is created in OnCreate, seeded with the
		''' top-level lines in LoadData, edited through the grid events and read by GetList to build
		''' the BOM line condition.
		''' </summary>
		Private m_CheckedGridItems As HashSet(Of Long)
		''' <summary>
		''' Row ID whose check cell is being edited; BeforeEditCell sets it and BeforeStopEdit
		''' consumes it, with 0 meaning no check cell is being edited.
		''' </summary>
		Private m_CheckedGridItem_ID As Long

		''' <summary>
		''' When the parent GUID matches none of the cases in OnCreate, theProductType keeps its
		''' default value, VariantArticle.
		''' </summary>
		Private Enum ProductType
			VariantArticle
			ArticleVariant
			Flat
			Service
			Bom
		End Enum

		''' <summary>
		''' Index i here lines up with index i in each defaults array, and all four arrays have 16
		''' entries; changing one array's order or length without the others misaligns the guards.
		''' </summary>
		Private Shared ReadOnly GuardPropertyName() As String =
				{
					"Runtime_CopyVariants",
					"Runtime_CopyVariantProductRelations",
					"Runtime_CopyVariantSpecialRelations",
					"Runtime_CopyVariantDocuments",
					"Runtime_CopyProductRelations",
					"Runtime_CopySpecialRelations",
					"Runtime_CopyDocuments",
					"Runtime_CopySalesPrizeConditions",
					"Runtime_CopyCustomersRelation",
					"Runtime_CopyPurchasePrizeConditions",
					"Runtime_CopySuppliersRelation",
					"Runtime_CopyProductWarehouseRelation",
					"Runtime_CopyProductVariantDisposition",
					"Runtime_CopyServiceCondition",
					"Runtime_CopyBomLines",
					"Runtime_CopySecuritySettings"
				}

		''' <summary>
		''' Defaults for variant articles: every guard starts on except Runtime_CopyServiceCondition
		''' and Runtime_CopyBomLines. A False entry makes the guard both unchecked and read-only.
		''' </summary>
		Private Shared ReadOnly VariantProductGuardPropertyDefaults() As Boolean =
				{
					True,
					True,
					True,
					True,
					True,
					True,
					True,
					True,
					True,
					True,
					True,
					True,
					True,
					False,
					False,
					True
				}
		''' <summary>
		''' Defaults for Flat, ArticleVariant and Bom products, with the four variant guards off.
		''' OnPropertyChanged also uses this array, for any product type, to pick which guards it
		''' toggles.
		''' </summary>
		Private Shared ReadOnly ProductGuardPropertyDefaults() As Boolean =
				{
					False,
					False,
					False,
					False,
					True,
					True,
					True,
					True,
					True,
					True,
					True,
					True,
					True,
					False,
					False,
					True
				}

		''' <summary>
		''' Defaults for service products: beyond the variant guards, purchase prices, suppliers,
		''' warehouse and disposition (indices 9 to 12) are off, while the service condition guard
		''' at index 13 is on.
		''' </summary>
		Private Shared ReadOnly ServiceProductGuardPropertyDefaults() As Boolean =
				{
					False,
					False,
					False,
					False,
					True,
					True,
					True,
					True,
					True,
					False,
					False,
					False,
					False,
					True,
					False,
					True
				}


		Protected Overrides Sub OnCreate()
			MyBase.OnCreate()

			Dim defaults() As Boolean
			' Only the parent business object's GUID decides the product type.
			Select Case Me.Parent.BusinessObject.GUID
				Case "c52594a8-78a0-48d2-b489-ab7290013dfa"
					theProductType = ProductType.Flat
				Case "1d825345-757b-4da8-8c50-751924548817"
					theProductType = ProductType.ArticleVariant
				Case "6c0f577e-43c8-41a5-9e21-507dec6a7e98"
					theProductType = ProductType.VariantArticle
				Case "911abd4b-1aef-4adc-946a-ce0ad6e44b18"
					theProductType = ProductType.Service
				Case "6547eb1b-205a-4049-bed4-16413fe25f28"
					theProductType = ProductType.Bom
			End Select

			Select Case theProductType
				Case ProductType.VariantArticle
					defaults = VariantProductGuardPropertyDefaults
				Case ProductType.Service
					defaults = ServiceProductGuardPropertyDefaults
				Case Else
					defaults = ProductGuardPropertyDefaults
			End Select
			' Example for a Service product: index 13, Runtime_CopyServiceCondition, gets ReadOnly
			' False and Value True, while index 14, Runtime_CopyBomLines, gets ReadOnly True and
			' Value False.
			For i As Integer = 0 To GuardPropertyName.Length - 1
				Properties.Add(GuardPropertyName(i), BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
				With Properties(GuardPropertyName(i))
					.ReadOnly = Not defaults(i)
					.Value = defaults(i)
				End With
			Next

			Properties.Add("Runtime_ShowCopiedProduct", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
			' Scratch property that serves as the editor for the grid's check column; its value is
			' written into m_CheckedGridItems when editing stops.
			Properties.Add("RuntimeEdit_Item_Checked", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
			m_CheckedGridItems = New HashSet(Of Long)
		End Sub

		Protected Overrides Sub OnLayout()
			MyBase.OnLayout()
			' The BOM grid is looked up only for Bom products, so every later use of tgBomLines
			' relies on this branch having run.
			If theProductType = ProductType.Bom Then
				tgBomLines = CType(Me.Host.Control("TGBomLines"), TreeGrid)
				tgBomLines.UpdateParent = False
			End If
			Try
				' Restores the user's last choice, or True when none is stored; OnCopyItem saves
				' the current value back.
				CheckUserSetting("Runtime_ShowCopiedProduct")
				' Only the checkbox is hidden; for non-service types the property still exists,
				' read-only and False, from its defaults entry.
				If theProductType <> ProductType.Service Then
					Properties("Runtime_CopyServiceCondition").[FindControl]().Visible = False
				End If
			Catch ex As Exception
				Portal.Trace.Log(ex, Me)
			End Try
		End Sub

		Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
			MyBase.OnPropertyChanged(sender, OldValue)
			Select Case sender.Name
				Case "Runtime_CopyVariants"
					If (Me.Visible = True) Then
						' Starting at index 1 skips Runtime_CopyVariants itself. Only guards that
						' are True in ProductGuardPropertyDefaults (indices 4 to 12 and 15) flip.
						' Each gets its read-only state inverted and its value set to its new
						' editability, so an editable, checked guard becomes read-only and
						' unchecked, and a second change restores it.
						For i As Integer = 1 To GuardPropertyName.Length - 1
							If (ProductGuardPropertyDefaults(i)) Then
								With Properties(GuardPropertyName(i))
									.ReadOnly = Not .ReadOnly
									.Value = Not .ReadOnly
								End With
							End If
						Next
					End If
				Case Else
			End Select
		End Sub

		Protected Overrides Sub OnControlEvent(ByVal sender As BW2Browser.Forms.Control, ByVal e As ControlEventArg)
			MyBase.OnControlEvent(sender, e)
			Select Case sender.Name
				Case "TGBomLines"
					Dim tgBomLines As TreeGrid = CType(sender, TreeGrid)
					Select Case e.Name
						Case "BeforeEditCell"
							With CType(e, TreeGrid.BeforeEditCell)
								' Only the check column gets an editor, prefilled with whether the
								' row's ID is already in the set. Any other column gets no edit
								' property and clears the pending row ID.
								If String.CompareOrdinal(.ColumnName, "BillOfMaterialItem_Checked") = 0 Then
									.EditProperty = Me.Properties("RuntimeEdit_Item_Checked")
									Properties("RuntimeEdit_Item_Checked").Value = m_CheckedGridItems.Contains(.ID)
									.Handled = True
									m_CheckedGridItem_ID = .ID
								Else
									.EditProperty = Nothing
									.Handled = True
									m_CheckedGridItem_ID = 0
								End If
							End With
						Case "BeforeStopEdit"
							With CType(e, TreeGrid.BeforeStopEdit)
								' The scratch value decides whether the pending ID joins or leaves
								' the set; adding an ID already present or removing an absent one
								' changes nothing.
								If (CBool(Properties("RuntimeEdit_Item_Checked").Value)) Then
									m_CheckedGridItems.Add(m_CheckedGridItem_ID)
								Else
									m_CheckedGridItems.Remove(m_CheckedGridItem_ID)
								End If
								.EditProperty = Nothing
								m_CheckedGridItem_ID = 0
								.Handled = True
								tgBomLines.RefreshDataLocal()
							End With
						Case "RefreshingData"
							With CType(e, TreeGrid.RefreshingData).Table
								' Each row's check cell is rewritten from the set, which makes
								' m_CheckedGridItems, not the grid cells, the record of what gets
								' copied.
								For i As Integer = 0 To .RowCount - 1
									Dim id As Long = CLng(.GetValue(i, "BillOfMaterialItem_ID"))
									.SetValue(i, "BillOfMaterialItem_Checked", m_CheckedGridItems.Contains(id))
								Next
							End With
					End Select
			End Select
		End Sub


		''' <summary>
		''' Fills the BOM grid once. It returns while IgnoreRefresh is set, which guards against the
		''' RefreshDataLocal call below, and when the grid already has rows. The Finally block
		''' clears IgnoreRefresh even if the query fails.
		''' </summary>
		Private Sub LoadData(ByVal sender As TreeGrid) Handles tgBomLines.DataRefreshed
			If tgBomLines.IgnoreRefresh Then Return
			If tgBomLines.InnerTable.RowCount > 0 Then Return
			Try
				tgBomLines.IgnoreRefresh = True
				tgBomLines.InnerTable.DeleteAllRows()
				Dim sel As String = Portal.TextElements.SQLReplacement("SQLTemplate.BillOfMaterialItems.ExpandHierarchy")
				' The placeholder takes the source item's numeric ID as plain text, so the
				' template is run as one finished SQL string.
				sel = sel.Replace("[{Item_ID}]", CLng(Properties("Runtime_Item_ID").Value).ToString())
				Dim tblBom As Table = Portal.GetTableNoCacheUpdate(sel)
				If tblBom IsNot Nothing AndAlso tblBom.RowCount > 0 Then
					' Rows are added in one batch, then result row i is copied into grid row i;
					' the source column Product_ID lands in BillOfMaterialItem_Product_ID.
					sender.InnerTable.Rows.Add(tblBom.RowCount)
					For i As Integer = 0 To tblBom.RowCount - 1
						Dim bomitm_ID As Long = CLng(tblBom.GetValue(i, "BillOfMaterialItem_ID"))
						Dim bomitm_Parent_ID As Long = CLng(tblBom.GetValue(i, "BillOfMaterialItem_Parent_ID"))
						sender.InnerTable.SetValue(i, "BillOfMaterialItem_ID", bomitm_ID)
						sender.InnerTable.SetValue(i, "BillOfMaterialItem_BOID", tblBom.GetValue(i, "BillOfMaterialItem_BOID"))
						sender.InnerTable.SetValue(i, "BillOfMaterialItem_Parent_ID", bomitm_Parent_ID)
						sender.InnerTable.SetValue(i, "BillOfMaterialItem_Product_ID", tblBom.GetValue(i, "Product_ID"))
						sender.InnerTable.SetValue(i, "BillOfMaterialItem_ProductVariant_ID", tblBom.GetValue(i, "BillOfMaterialItem_ProductVariant_ID"))
						sender.InnerTable.SetValue(i, "Product_Unit_ID", tblBom.GetValue(i, "Product_Unit_ID"))
						sender.InnerTable.SetValue(i, "BillOfMaterialItem_Quantity", tblBom.GetValue(i, "BillOfMaterialItem_Quantity"))
						sender.InnerTable.SetValue(i, "BillOfMaterialItem_NodeOrder", tblBom.GetValue(i, "BillOfMaterialItem_NodeOrder"))
						sender.InnerTable.SetValue(i, "IsActive", (bomitm_Parent_ID = 0))
						If bomitm_Parent_ID = 0 Then
							m_CheckedGridItems.Add(bomitm_ID)
						End If
					Next
				End If
				tgBomLines.RefreshDataLocal()
			Finally
				tgBomLines.IgnoreRefresh = False
			End Try
		End Sub


		Protected Overrides Sub OnCopyItem()
			Dim strItemCode As String = CStr(Me.Properties("Runtime_Item_Code").Value)
			Dim showProduct As Boolean = CBool(Properties("Runtime_ShowCopiedProduct").Value)
			' The choice to show the copy is saved before the code check, so it persists even when
			' the copy is refused.
			UserSettings.SetValue("Runtime_ShowCopiedProduct", showProduct)
			UserSettings.Write()

			' The new code must be unused: any product with it, or for article variants any variant
			' of the same product with it, stops the copy. Quotes are doubled for the SQL literal.
			Dim variantCodeUsed As Boolean = False
			If theProductType = ProductType.ArticleVariant Then
				Using dbs As Database.DBScript = Portal.CreateDBScript()
					dbs.AddSelect("variants", "SELECT ProductVariant_ID FROM terpProductsVariants WHERE ProductVariant_Product_ID=(SELECT ProductVariant_Product_ID FROM terpProductsVariants WHERE ProductVariant_ID=@1) AND ProductVariant_Code=@2", CLng(Me.Properties("Runtime_Item_ID").Value), strItemCode)
					variantCodeUsed = dbs.Execute().HasData("variants")
				End Using
			End If
			' The product code check runs for every type, with the variant check added only for
			' ArticleVariant. A match in either shows the "ProductNoExists" message, and nothing
			' is copied.
			If GetTable("SELECT Product_ID, Product_BOID FROM terpProducts WHERE Product_Code='" & Replace(strItemCode, "'", "''") & "'").RowCount > 0 OrElse variantCodeUsed Then
				MsgBox("ProductNoExists")
			Else
				Dim lngItemID As Long = CLng(Me.Properties("Runtime_Item_ID").Value)

				Dim lst As List(Of CopyItemLine) = GetList(lngItemID)
				' Each array grows by one element per step, so index k in all three refers to the
				' same CopyItemLine: guard property name, GUID and condition.
				Dim complementary As String() = New String(-1) {}
				Dim rowNos As String() = New String(-1) {}
				Dim wheres As String() = New String(-1) {}
				For Each item As CopyItemLine In lst
					Array.Resize(complementary, complementary.Length + 1)
					complementary(complementary.Length - 1) = item.Condition
					Array.Resize(rowNos, rowNos.Length + 1)
					rowNos(rowNos.Length - 1) = item.GuId
					Array.Resize(wheres, wheres.Length + 1)
					wheres(wheres.Length - 1) = item.Where
				Next
				With Portal
					Dim NewProductID As Long
					' Article variants are copied under ProductVariant_Code, every other type
					' under Product_Code. Only a nonzero new ID is opened, and only when the user
					' asked to see the copy.
					If theProductType = ProductType.ArticleVariant Then
						NewProductID = CopyItem("ProductVariant_Code", strItemCode, complementary, rowNos, wheres)
					Else
						NewProductID = CopyItem("Product_Code", strItemCode, complementary, rowNos, wheres)
					End If
					If (NewProductID <> 0) Then
						If showProduct = True Then
							.OpenItem(NewProductID).Show()
						End If
					End If
				End With
			End If
		End Sub

		''' <summary>
		''' Builds the copy steps for the source item. "where" starts as " = id", and for variant
		''' articles it is widened to an IN subquery over every variant of the product. Example with
		''' ID 42: "ProductReference_ProductVariant_ID  = 42" becomes "... IN (SELECT
		''' ProductVariant_ID FROM terpProductsVariants WHERE ProductVariant_Product_ID = 42 ) ".
		''' </summary>
		Protected Function GetList(ByVal OldProductID As Long) As List(Of CopyItemLine)
			Dim lst As New List(Of CopyItemLine)
			Dim where As String = " = " & OldProductID
			Dim prop As String

			lst.Add(New CopyItemLine("Varianten", "Runtime_CopyVariants", "1d825345-757b-4da8-8c50-751924548817", "ProductVariant_Product_ID=" & OldProductID))
			lst.Add(New CopyItemLine("Sicherheitseintrag", "Runtime_CopySecuritySettings", "9d300de9-c7ac-466d-bcea-9c47c6ddcd4f", "ItemSecuritySetting_Item_ID " & where))
			' Variant articles also get product-level steps, keyed directly on the product ID and
			' guarded by the Variant* properties. They reuse the GUIDs of the later steps, which
			' then cover the variants' rows.
			If theProductType = ProductType.VariantArticle Then
				lst.Add(New CopyItemLine("ProductReference", "Runtime_CopyVariantProductRelations", "fe9af5a8-abbb-48ae-9733-6ca3d460f726", "ProductReference_Product_ID = " & OldProductID & " AND ProductReference_ProductVariant_ID IS NULL"))
				lst.Add(New CopyItemLine("Weitere Relationen", "Runtime_CopyVariantSpecialRelations", "395e4af5-ce01-443d-be1d-0670331f27b7", "ItemAdditionalRelation_Item_ID = " & OldProductID))
				lst.Add(New CopyItemLine("Dokument Link", "Runtime_CopyVariantDocuments", "d7cd96a8-bd8c-484f-a0ea-35bd005f9ab8", "Document_ID IN (SELECT DocumentLink_Document_ID FROM terpDocumentsLinks WHERE DocumentLink_Item_ID = " & OldProductID & " AND DocumentLink_BOID = " & Portal.GetItemIDbyGUID("53bf03eb-dd5b-4550-8297-8f9531c3a280") & ")"))
				lst.Add(New CopyItemLine("Dokument Anhang", "Runtime_CopyVariantDocuments", "53bf03eb-dd5b-4550-8297-8f9531c3a280", "DocumentLink_Item_ID = " & OldProductID))
				lst.Add(New CopyItemLine("Dokument Links", "Runtime_CopyVariantDocuments", "f5ce0de0-7980-4e72-9316-c838aae2f5a0", "DocumentLink_Item_ID = " & OldProductID))
				where = " IN (SELECT ProductVariant_ID FROM terpProductsVariants WHERE ProductVariant_Product_ID = " & OldProductID & " ) "
			End If

			lst.Add(New CopyItemLine("ProductReference", "Runtime_CopyProductRelations", "fe9af5a8-abbb-48ae-9733-6ca3d460f726", "ProductReference_ProductVariant_ID " & where))
			lst.Add(New CopyItemLine("Weitere Relationen", "Runtime_CopySpecialRelations", "395e4af5-ce01-443d-be1d-0670331f27b7", "ItemAdditionalRelation_Item_ID " & where))
			lst.Add(New CopyItemLine("Dokument Link", "Runtime_CopyDocuments", "d7cd96a8-bd8c-484f-a0ea-35bd005f9ab8", "Document_ID IN (SELECT DocumentLink_Document_ID FROM terpDocumentsLinks WHERE DocumentLink_Item_ID " & where & " AND DocumentLink_BOID = " & Portal.GetItemIDbyGUID("53bf03eb-dd5b-4550-8297-8f9531c3a280") & ")"))
			lst.Add(New CopyItemLine("Dokument Anhang", "Runtime_CopyDocuments", "53bf03eb-dd5b-4550-8297-8f9531c3a280", "DocumentLink_Item_ID " & where))
			lst.Add(New CopyItemLine("Dokument Links", "Runtime_CopyDocuments", "f5ce0de0-7980-4e72-9316-c838aae2f5a0", "DocumentLink_Item_ID " & where))

			lst.Add(New CopyItemLine("Verkauf Artikelpreis", "Runtime_CopySalesPrizeConditions", "d29e7a23-724a-4dc0-8a69-ce3b3c77e880", "Discount_ProductVariant_ID " & where))
			lst.Add(New CopyItemLine("Verkauf Artikelrabatt", "Runtime_CopySalesPrizeConditions", "7f609742-9636-433a-855f-8e2004c391b1", "Discount_ProductVariant_ID " & where))
			lst.Add(New CopyItemLine("Verkauf Kundenpreis", "Runtime_CopySalesPrizeConditions", "92dce421-6c79-4fe2-a8b7-6e53e048b2eb", "Discount_ProductVariant_ID " & where))

			lst.Add(New CopyItemLine("Artikel - Kundenrelation", "Runtime_CopyCustomersRelation", "363d3416-6840-4bf1-ad54-9a54e65b648a", "ProductVariantAccount_ProductVariant_ID " & where))

			lst.Add(New CopyItemLine("Einkauf Artikelpreis", "Runtime_CopyPurchasePrizeConditions", "f33c83ff-4218-4988-986a-baaecdd92755", "Discount_ProductVariant_ID " & where))
			lst.Add(New CopyItemLine("Einkauf Artikelrabatt", "Runtime_CopyPurchasePrizeConditions", "ddb10765-b7ee-45d1-aead-f63ba6757cd6", "Discount_ProductVariant_ID " & where))
			lst.Add(New CopyItemLine("Lieferantenpreis", "Runtime_CopyPurchasePrizeConditions", "823573d3-f205-41ce-8379-f033a38a104b", "Discount_ProductVariant_ID " & where))

			lst.Add(New CopyItemLine("Artikel - Lieferantenrelation", "Runtime_CopySuppliersRelation", "7c5b1469-dffa-403d-8ef6-a6b96958d963", "ProductVariantAccount_ProductVariant_ID " & where))

			lst.Add(New CopyItemLine("Standardlager", "Runtime_CopyProductWarehouseRelation", Nortavex.Business.Constants.Warehouse.Objects.StandartWarehouse.Guid, "ProductVariantWarehouse_ProductVariant_ID " & where))
			lst.Add(New CopyItemLine("Bedarfsberechnung", "Runtime_CopyProductVariantDisposition", "94f26064-4029-465e-acfd-ad77aa1d8d4b", "ProductVariantDisposition_ProductVariant_ID " & where))
			lst.Add(New CopyItemLine("Mitarbeiterkonditionen", "Runtime_CopyServiceCondition", "97e38e6a-03dc-46d0-9077-48ba36a9dcca", "PersonnelProduct_Product_ID " & where))

			' The BOM step is always listed. Unless this is a Bom product with ticked lines, its
			' guard is forced False and "(1=0)" matches no rows. Example: ticks {5,9} on product
			' 42 give "... = 42 AND BillOfMaterialItem_ID IN (5,9)". The guard value is set here
			' because OnCopyItem calls GetList just before copying.
			prop = "BillOfMaterialItem_Parent_Product_ID = " & OldProductID
			If theProductType = ProductType.Bom AndAlso (m_CheckedGridItems.Count > 0) Then
				Properties("Runtime_CopyBomLines").Value = True
				prop &= " AND BillOfMaterialItem_ID IN (" & String.Join(",", m_CheckedGridItems.ToArray) & ")"
			Else
				Properties("Runtime_CopyBomLines").Value = False
				prop &= " AND (1=0)"
			End If

			lst.Add(New CopyItemLine("Bom Lines", "Runtime_CopyBomLines", "3dd17269-8cfc-4d3f-91ff-63ca2a3cf7bb", prop))

			Return lst
		End Function

		''' <summary>
		''' Blanks three properties on the copied item, each only when that item has it, so the copy
		''' does not carry over the source's values for them.
		''' </summary>
		Protected Overrides Sub OnPropertiesCopied(tbi As BusinessItem)
			MyBase.OnPropertiesCopied(tbi)
			If (tbi.Properties.Exists("ProductVariantCalculatedPrice_AveragePurchasePrice")) Then
				tbi.Properties("ProductVariantCalculatedPrice_AveragePurchasePrice").Value = Nothing
			End If
			If (tbi.Properties.Exists("ProductVariantCalculatedPrice_InventoryPriceCalculation_ID")) Then
				tbi.Properties("ProductVariantCalculatedPrice_InventoryPriceCalculation_ID").Value = Nothing
			End If
			If (tbi.Properties.Exists("ProductVariant_EuropeanArticleNo")) Then
				tbi.Properties("ProductVariant_EuropeanArticleNo").Value = Nothing
			End If
		End Sub

		''' <summary>
		''' Sets the property to the stored boolean when the key exists, otherwise to Checked, which
		''' defaults to True.
		''' </summary>
		Private Sub CheckUserSetting(ByVal PropName As String, Optional ByVal Checked As Boolean = True)
			If UserSettings.KeyExists(PropName) Then
				Properties(PropName).Value = UserSettings.GetBoolean(PropName)
			Else
				Properties(PropName).Value = Checked
			End If
		End Sub
	End Class
End Namespace
