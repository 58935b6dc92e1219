' Implements the offer sales document: actions that turn an offer into follow-on documents (order,
' rental note, invoice, delivery note, requisition notes, purchase order, support request) plus
' lifecycle overrides of DocumentBase. Most transfer actions first run a SQL check against
' dependent documents or records, and stop with a message or an exception when one exists.
' Otherwise they create a wizard item, give it the offer's ID, business object GUID, target GUID,
' subject and number through Runtime_ properties, and then show it. The overrides add menus, set
' defaults and validation SQL, recompute the due date when the date or validity changes, and on
' save clear the budget-relevant flag on sibling offers of the same opportunity.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Global
Imports Nortavex.Accounts.Search
Imports Nortavex.Business
Imports Nortavex.Business.Sales
Imports Nortavex.BW2Client.Extensions
Imports Nortavex.ObjectModel.Business
Imports W2RentalNote = Nortavex.ObjectModel.Business.RentalNote

Namespace Sales.Documents
	Public Class Offer
		Inherits DocumentBase

#Region "Methods : Public"

		<CallableAction(CallableActionMode.OpenForWrite)>
		Public Sub ProcessToOrder()
			' The created item learns which offer it came from only through the Runtime_
			' properties below, all of which are set before Show.
			Dim item As BusinessItem = CreateItem("29b11560-0e7d-4f9d-a053-eee9aef9083f", False)

			item.Properties("Runtime_Source_Item_ID").Value = ID
			item.Properties("Runtime_Source_BusinessObject_Guid").Value = BusinessObject.GUID
			item.Properties("Runtime_Target_BusinessObject_Guid").Value = Constants.Sales.Objects.Order.Guid

			item.Properties("Runtime_Source_Subject").Value = Properties(Prefix & "Document_Subject").Value
			' The number comes from SalesDocumentNumber here, while the invoice and delivery-note
			' actions read the Document_Number property.
			item.Properties("Runtime_Source_Number").Value = SalesDocumentNumber

			item.Show()
		End Sub

		<CallableAction(CallableActionMode.OpenForWrite)>
		Public Sub ProcessToRentalNote()
			' Selects the product variant of every product line on this offer whose variant also
			' has a row in terpRentalObjects; lines without a rental object are ignored.
			Dim query As String =
					$"SELECT SalesDocumentItem_ProductVariant_ID
FROM terpSalesDocumentsItems
WHERE SalesDocumentItem_SalesDocument_ID = {ID}
AND SalesDocumentItem_BOID = {Constants.Sales.Objects.ProductLine.Id}
AND EXISTS (
  SELECT 1 
  FROM terpRentalObjects
  WHERE RentalObject_ProductVariant_ID = SalesDocumentItem_ProductVariant_ID
)"

			' Distinct makes repeated lines of one variant count once. Example: variants 7 and 7
			' give one value and continue; variants 7 and 9 give two values, and no rental lines
			' give zero, so both of those cancel.
			Dim results As IReadOnlyList(Of Long) =
				DataTableProviderHelper.GetTableRows(Portal.GetTable(query)).Select(Function(r) r.AsInt64("SalesDocumentItem_ProductVariant_ID")).Distinct().ToList()

			If results.Count <> 1 Then
				Throw New BW2CancelledException("SalesOfferToRentalNoteRequiresOneRentalObjectProductVariant", Nothing)
			End If

			' The typed wizard class exposes RentalObjectProductVariantId, which the untyped
			' BusinessItem used by the other actions does not.
			Dim item As ProcessTo_RentalNote = CreateTypedItem(Of ProcessTo_RentalNote)("750eecc3-7fb3-48a3-b3bc-cef938428521", False)

			item.Properties("Runtime_Source_Item_ID").Value = ID
			item.Properties("Runtime_Source_BusinessObject_Guid").Value = BusinessObject.GUID
			item.Properties("Runtime_Target_BusinessObject_Guid").Value = Constants.CustomerServices.Objects.RentalNote.Guid

			item.Properties("Runtime_Source_Subject").Value = Properties(Prefix & "Document_Subject").Value
			item.Properties("Runtime_Source_Number").Value = SalesDocumentNumber
			' Single cannot fail here because the check above leaves exactly one element.
			item.RentalObjectProductVariantId = results.Single()
			item.Show()
		End Sub

		<CallableAction(CallableActionMode.OpenForWrite)>
		Public Sub ProcessToInvoice()
			' Lists the numbers of non-deleted documents, of either of two business object types,
			' whose lines name a line of this offer as their source offer line. The second GUID is
			' the one ProcessToDeliveryNote uses as its target object, and the status GUID is the
			' one GenerateRequisitionNotes names editStatusDeleted.
			Dim query As String = "SELECT SalesDocument_Number FROM terpSalesDocumentsItems dependentLines" & " " &
														  "JOIN terpSalesDocuments dependentDocs ON dependentDocs.SalesDocument_ID = dependentLines.SalesDocumentItem_SalesDocument_ID" & " " &
														  "JOIN terpSalesDocumentsItems thisOfferLines ON thisOfferLines.SalesDocumentItem_ID = dependentLines.SalesDocumentItem_SourceOffer_SalesDocumentItem_ID" & " " &
														  "WHERE thisOfferLines.SalesDocumentItem_SalesDocument_ID = " & ID & " " &
														  "AND (dependentDocs.SalesDocument_BOID = [{GetItemIDbyGuid(1acef6e3-dc4c-4fc3-8789-a2896089b74d)}] OR dependentDocs.SalesDocument_BOID = [{GetItemIDbyGuid(4bf5a123-8cee-46fa-b135-6c2ea558c3fc)}])" & " " &
														  "AND dependentDocs.SalesDocument_Edit_Status_Dimension_ID <> [{GetItemIDbyGuid(3f7ad2d2-8d4e-4cd6-9d1c-99c27f3166e6)}]"
			' ReplaceSQL runs over the query text first because it contains
			' [{GetItemIDbyGuid(...)}] tokens.
			Dim t As Tools.Table = Portal.GetTableNoCacheUpdate(ReplaceSQL(query, False, Nothing, False))
			If t.RowCount > 0 Then
				Dim message As String = String.Empty
				' Builds a comma-separated list for the caption's format slot. Example: dependents
				' 1005 and 1012 give "1005,1012".
				For i = 0 To t.RowCount - 1
					If i > 0 Then message &= ","
					message &= CLng(t.GetValue(i, 0))
				Next

				message = String.Format(GetCaptionByKey("SalesOfferCannotBeInvoicedDueToDependencies"), message)
				' Interactive sessions get a message box; without a UI, the BW2CancelledException
				' carries the same text to the caller.
				If Portal.Application.Interactive Then
					MsgBox(message, "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
				Else
					Throw New BW2CancelledException(message, Nothing)
				End If
				' Reached only after the message box; no invoice wizard is created while
				' dependents exist.
				Return
			End If

			' The target GUID is taken from the configured business object info instead of a
			' Constants entry.
			Dim invoiceVorgangs As Infos.BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos("7265cc81-e817-4790-a3eb-3a7a048498ce")
			Dim item As BusinessItem = CreateItem("b87d536b-69f8-4030-8e86-c951f46383a9", False)
			item.Properties("Runtime_Source_Item_ID").Value = ID
			item.Properties("Runtime_Source_BusinessObject_Guid").Value = BusinessObject.GUID
			item.Properties("Runtime_Target_BusinessObject_Guid").Value = invoiceVorgangs.GUID
			item.Properties("Runtime_Source_Subject").Value = Properties(Prefix & "Document_Subject").Value
			item.Properties("Runtime_Source_Number").Value = Properties(Prefix & "Document_Number").Value
			item.Show()
		End Sub

		<CallableAction(CallableActionMode.OpenForWrite)>
		Public Sub ProcessToDeliveryNote()
			' Same check as ProcessToInvoice but with only the first business object type.
			' Existing documents of the type used below as this action's target do not block it.
			Dim query As String = "SELECT SalesDocument_Number FROM terpSalesDocumentsItems dependentLines" & " " &
														  "JOIN terpSalesDocuments dependentDocs ON dependentDocs.SalesDocument_ID = dependentLines.SalesDocumentItem_SalesDocument_ID" & " " &
														  "JOIN terpSalesDocumentsItems thisOfferLines ON thisOfferLines.SalesDocumentItem_ID = dependentLines.SalesDocumentItem_SourceOffer_SalesDocumentItem_ID" & " " &
														  "WHERE thisOfferLines.SalesDocumentItem_SalesDocument_ID = " & ID & " " &
														  "AND dependentDocs.SalesDocument_BOID = [{GetItemIDbyGuid(1acef6e3-dc4c-4fc3-8789-a2896089b74d)}]" & " " &
														  "AND dependentDocs.SalesDocument_Edit_Status_Dimension_ID <> [{GetItemIDbyGuid(3f7ad2d2-8d4e-4cd6-9d1c-99c27f3166e6)}]"
			Dim t As Tools.Table = Portal.GetTableNoCacheUpdate(ReplaceSQL(query, False, Nothing, False))
			If t.RowCount > 0 Then
				Dim message As String = String.Empty
				For i = 0 To t.RowCount - 1
					If i > 0 Then message &= ","
					message &= CLng(t.GetValue(i, 0))
				Next

				' The caption key text is used exactly as written, because it must match the
				' stored caption entry.
				message = String.Format(GetCaptionByKey("SalesOfferCannotBeProcessedToDeliveryNotedDueToDependencies"), message)
				If Portal.Application.Interactive Then
					MsgBox(message, "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
				Else
					Throw New BW2CancelledException(message, Nothing)
				End If
				Return
			End If

			Dim deliveryNoteVorgangs As Infos.BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos("4bf5a123-8cee-46fa-b135-6c2ea558c3fc")
			Dim item As BusinessItem = CreateItem("b022002e-20e3-4ee6-8631-380e70156308", False)
			item.Properties("Runtime_Source_Item_ID").Value = ID
			item.Properties("Runtime_Source_BusinessObject_Guid").Value = BusinessObject.GUID
			item.Properties("Runtime_Target_BusinessObject_Guid").Value = deliveryNoteVorgangs.GUID
			item.Properties("Runtime_Source_Subject").Value = Properties(Prefix & "Document_Subject").Value
			item.Properties("Runtime_Source_Number").Value = Properties(Prefix & "Document_Number").Value
			item.Show()
		End Sub

#End Region

#Region "Methods : Public Shared"

		''' <summary>
		''' Runs once for a selection of offers. Their IDs arrive in aci.RelatedItemIDRange, so it
		''' does not use an instance ID.
		''' </summary>
		<CallableAction(CallableActionMode.OpenForWrite Or CallableActionMode.SharedAction)>
		Public Shared Sub GenerateRequisitionNotes(ByVal aci As ActionCallerInfo)
			' An empty selection does nothing.
			If aci.RelatedItemIDRange.Length <= 0 Then Return
			Dim editStatusDeleted As Long = Portal.CurrentInstance.GetItemIDbyGUID("3f7ad2d2-8d4e-4cd6-9d1c-99c27f3166e6")
			' Counts non-deleted purchase document lines linked through
			' terpItemsAdditionalRelations to lines of the selected offers, or to lines of any
			' document derived from those offers' lines. One such line stops the whole action.
			Dim Query As String = "SELECT COUNT(1) FROM terpPurchaseDocumentsItems"
			Query &= " JOIN terpPurchaseDocuments ON PurchaseDocument_ID = PurchaseDocumentItem_PurchaseDocument_ID"
			Query &= " JOIN terpItemsAdditionalRelations ON ItemAdditionalRelation_Related_Item_ID = PurchaseDocumentItem_ID"
			Query &= " JOIN terpSalesDocumentsItems ON SalesDocumentItem_ID = ItemAdditionalRelation_Item_ID"
			Query &= " WHERE PurchaseDocument_Edit_Status_Dimension_ID <> " & editStatusDeleted
			Query &= " AND ("
			Query &= " SalesDocumentItem_SalesDocument_ID IN (" & TextConverter.Join(aci.RelatedItemIDRange, ",") & ")"
			Query &= " OR SalesDocumentItem_SalesDocument_ID IN ("
			Query &= "  SELECT SalesDocumentItem_SalesDocument_ID FROM terpSalesDocumentsItems"
			Query &= "  WHERE SalesDocumentItem_SourceOffer_SalesDocumentItem_ID IN"
			Query &= "  (SELECT SalesDocumentItem_ID FROM terpSalesDocumentsItems WHERE SalesDocumentItem_SalesDocument_ID IN (" & TextConverter.Join(aci.RelatedItemIDRange, ",") & ")))"
			Query &= ")"
			If CInt(Portal.CurrentInstance.GetSQLValue(Query)) > 0 Then
				Portal.CurrentInstance.Application.StartItem.MsgBox("GeneratePurchaseOrder_PurchaseOrdersExist", "GeneratePurchaseOrder_PurchaseOrdersExistTitle", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
				Return
			End If

			' Offers that already have dependent lines are left out of generation. The helper
			' below collects the ones to report.
			Dim generateOffers As List(Of Long) = Offer.GetOfferIdsWithoutOrders(aci.RelatedItemIDRange)
			Dim salesDocumentIdsToIgnore As List(Of Long) = SalesDocumentHelper.GetSalesDocumentNumbersToIgnore(aci.RelatedItemIDRange, generateOffers)

			' The message only informs the user; generation still goes on for the remaining
			' offers.
			If salesDocumentIdsToIgnore.Count > 0 Then
				Dim message As String = String.Format(Portal.CurrentInstance.Application.StartItem.GetCaptionByKey("GenerateRequisitionNotes_ExistingOrder"), TextConverter.Join(salesDocumentIdsToIgnore.ToArray(), ", "))
				Portal.CurrentInstance.Application.StartItem.MsgBox(message, "GenerateRequisitionNotes", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
			End If

			SalesDocumentHelper.GenerateRequisitionNotes(generateOffers.ToArray())

		End Sub

		''' <summary>
		''' Returns the IDs from offerIds that still have at least one line no other line names as
		''' its source offer line. Only the parent document's ID matters, so a dependent of any
		''' document type counts, not only orders.
		''' </summary>
		Public Shared Function GetOfferIdsWithoutOrders(ByVal offerIds As Long()) As List(Of Long)

			' The LEFT JOINs keep offers with no lines at all, and each unreferenced line produces
			' a NULL sdiOrder row. Example: offer 10 has lines A and B, and an order line
			' references A. Row (10, B, NULL) survives, so 10 is returned. If both lines were
			' referenced, 10 would be dropped.
			Dim result As New List(Of Long)
			' first get all offers depending on the documents
			Dim t As Tools.Table = Portal.CurrentInstance.GetTable(
				"SELECT DISTINCT sd.SalesDocument_ID AS sdOffer_ID FROM terpSalesDocuments AS sd " &
				"LEFT JOIN terpSalesDocumentsItems AS sdiOffer ON sd.SalesDocument_ID = sdiOffer.SalesDocumentItem_SalesDocument_ID " &
				"LEFT JOIN terpSalesDocumentsItems AS sdiOrder ON sdiOffer.SalesDocumentItem_ID = sdiOrder.SalesDocumentItem_SourceOffer_SalesDocumentItem_ID " &
				"WHERE sd.SalesDocument_ID IN (" & TextConverter.Join(offerIds, ",") & ") AND " &
				"sdiOrder.SalesDocumentItem_ID IS NULL " _
			)
			For i As Integer = 0 To t.RowCount - 1
				Dim itemID As Long = CType(t.GetValue(i, "sdOffer_ID"), Long)
				result.Add(itemID)
			Next

			Return result

		End Function

#End Region


		<CallableAction(CallableActionMode.OpenForWrite)>
		Public Sub GeneratePurchaseOrder()
			' Counts demand items for this offer, or for documents derived from its lines, whose
			' status is not the one named demandStatusFilled. Any such item means requisition
			' notes exist, so no purchase order wizard opens.
			Dim demandStatusFilled As Long = Portal.CurrentInstance.GetItemIDbyGUID("6c90012a-72b5-49f7-a846-216ab5aea962")
			Dim Query As String = "SELECT COUNT(1) FROM terpProductsVariantsDemandsItems WHERE"
			Query &= " ProductVariantDemandItem_Status_Dimension_ID <> " & demandStatusFilled
			Query &= " AND ("
			Query &= "ProductVariantDemandItem_SalesDocument_ID = " & ID
			Query &= " OR ProductVariantDemandItem_SalesDocument_ID IN"
			Query &= " (SELECT SalesDocumentItem_SalesDocument_ID FROM terpSalesDocumentsItems"
			Query &= " WHERE SalesDocumentItem_SourceOffer_SalesDocumentItem_ID IN"
			Query &= " (SELECT SalesDocumentItem_ID FROM terpSalesDocumentsItems WHERE SalesDocumentItem_SalesDocument_ID = " & ID & "))"
			Query &= " )"
			If CInt(GetSQLValue(Query)) > 0 Then
				MsgBox("GeneratePurchaseOrder_ReqNotesExist", "GeneratePurchaseOrder_ReqNotesExistTitle", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
				Return
			End If

			' Reuses the shared offer filtering with a one-element array. generateOffers therefore
			' holds at most this offer's own ID.
			Dim idArray As Long() = New Long() {ID}

			Dim generateOffers As List(Of Long) = Offer.GetOfferIdsWithoutOrders(idArray)
			Dim salesDocumentIdsToIgnore As List(Of Long) = SalesDocumentHelper.GetSalesDocumentNumbersToIgnore(idArray, generateOffers)

			If salesDocumentIdsToIgnore.Count > 0 Then
				Dim message As String = String.Format(Portal.CurrentInstance.Application.StartItem.GetCaptionByKey("GeneratePurchaseOrder_ExistingOrder"), TextConverter.Join(salesDocumentIdsToIgnore.ToArray(), ", "))
				Portal.CurrentInstance.Application.StartItem.MsgBox(message, "GeneratePurchaseOrder", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
			End If

			' An empty list means this offer already has dependents everywhere, so only the
			' message above is shown.
			If generateOffers.Count > 0 Then
				Dim generatePurchaseOrderWizard As BusinessItem = Portal.CurrentInstance.CreateItem(Constants.Purchase.Objects.GeneratePurchaseOrderWizard.Guid, False)
				generatePurchaseOrderWizard.Properties("Runtime_Source_Item_ID").Value = generateOffers(0)
				generatePurchaseOrderWizard.Properties("Runtime_Source_BusinessObject_Guid").Value = BusinessObject.GUID
				generatePurchaseOrderWizard.Properties("Runtime_Target_BusinessObject_Guid").Value = Constants.Purchase.Objects.Order.Guid
				generatePurchaseOrderWizard.Properties("Runtime_Source_Subject").Value = Properties(Prefix & "Document_Subject").Value
				generatePurchaseOrderWizard.Properties("Runtime_Source_Number").Value = Properties(Prefix & "Document_Number").Value

				' ShowDialog opens the wizard modally, unlike the Show calls of the other transfer
				' actions.
				generatePurchaseOrderWizard.ShowDialog()
			End If
		End Sub

		<CallableAction(CallableActionMode.OpenForWrite)>
		Public Sub GenerateSupportRequest()
			' When support request items are disabled in the registry, the action fails before any
			' database query.
			If Not Constants.CustomerServices.Registry.EnableItemsForServiceOrder.Value Then
				Throw New Nortavex.LocalizableException("GenerateSupportRequest_CaseItemsDisabled", "Can not transfer the selected quote to a support request because support request items are disabled")
			End If

			' A case that is not in the recycle bin and already points at this offer blocks a
			' second transfer.
			Dim query As String = "SELECT COUNT(1) FROM terpCases WHERE Case_RecycleBin = 0 AND Case_Item_ID = " & ID
			If CInt(GetSQLValue(query)) > 0 Then
				Throw New Nortavex.LocalizableException("GenerateSupportRequest_ExistingCase", "Cannot transfer the selected quote to a support request because it has already been transferred")
			End If

			' Collects product lines that count toward the sum and are not options (a NULL
			' IsOption counts as not an option), and whose variant's business object is in the
			' ProductVariants group.
			query = "SELECT SalesDocumentItem_ID " & vbCrLf &
				"FROM terpSalesDocumentsItems " & vbCrLf &
				"INNER JOIN terpProductsVariants ON ProductVariant_ID = SalesDocumentItem_ProductVariant_ID" & vbCrLf &
				"WHERE SalesDocumentItem_SalesDocument_ID = " & ID & vbCrLf &
				"AND SalesDocumentItem_BOID = " & Constants.Sales.Objects.ProductLine.Id & " " & vbCrLf &
				"AND SalesDocumentItem_IncludeInSum = 1 " & vbCrLf &
				"AND (SalesDocumentItem_IsOption IS NULL OR SalesDocumentItem_IsOption <> 1)" & vbCrLf &
				"AND ProductVariant_BOID IN (" & String.Join(", ", Constants.Products.Groups.ProductVariants.MemberIds) & ")"

			Dim itemIds As List(Of Long) =
				DataTableProviderHelper.GetTableRows(GetTable(query)).Select(Function(r) Convert.ToInt64(r("SalesDocumentItem_ID"))).ToList()

			' The generator comes from ContainerFactory and gets this offer's ID plus the selected
			' lines, which may be an empty list.
			Dim supportRequestId As Nortavex.ObjectModel.ItemUniqueId = Nortavex.ContainerFactory.GetItem(Of Nortavex.Business.Sales.SupportRequestConversion.ISupportRequestGenerator)(Nothing).CreateSupportRequest(ID, itemIds)
			' An empty ItemUniqueId means no request was created, so nothing is opened.
			If Not supportRequestId.IsEmpty Then
				Portal.OpenItem(supportRequestId.Id, supportRequestId.Boid, BusinessItem.OpenStyle.Normal).Show()
			End If
		End Sub

#Region "Methods : Protected"

		Protected Overrides Sub OnCreate()
			MyBase.OnCreate()

			' The edit-status menus are added after the base class has built its own.
			Menus.Add("SetEditStatus_Editing", "SetEditStatus_Editing", "item_edit", "")
			Menus.Add("SetEditStatus_Released", "SetEditStatus_Released", "item_released", "")
		End Sub

		Protected Overrides Sub SetDefaultValues()
			MyBase.SetDefaultValues()
			' New offers start with the not-invoiced invoice status.
			Properties(Prefix & "Document_Invoice_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.InvoiceStatus.ID.NotInvoiced
		End Sub

		Protected Overrides Sub SetUserValidationRulesSQL()
			MyBase.SetUserValidationRulesSQL()
			' CInt of a True registry value is -1 in Visual Basic. So the rule is "(0=0 OR ...)"
			' when the flag is off, which accepts every account. It is "(-1=0 OR ...)" when the
			' flag is on, so the account's sales status must be one of the two listed items.
			Properties("SalesDocument_Account_ID").UserValidationRuleSQL =
				"(" & CInt(Portal.RegistryEntryBoolean("3747ba6e-e251-4d1d-8728-6dd87a5eabde")) &
				"=0 OR Account_Sales_Status_Dimension_ID IN (" &
					"[{GetItemIDByGuid(5b76ca86-0780-4448-934a-56521466aa0c)}], " &
					"[{GetItemIDByGuid(2509cf3e-759c-47d2-be7a-dbbd008387e5)}]))"
		End Sub

		Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
			MyBase.OnPropertyChanged(sender, OldValue)

			Select Case sender.Name
				Case "SalesDocument_Date", "SalesDocument_Offer_Validity_Dimension_ID"
					SetDateDue()
				Case "SalesDocument_AcceptStatus_Dimension_ID"
					' Clearing the accept status clears its date. Each change to a non-empty
					' status stamps the current time again.
					If Properties("SalesDocument_AcceptStatus_Dimension_ID").IsEmpty Then
						Properties("SalesDocument_AcceptStatusDate").ManagedValue = Nothing
					Else
						Properties("SalesDocument_AcceptStatusDate").ManagedValue = Date.Now
					End If
			End Select
		End Sub

		''' <summary>
		''' The due date is the document date plus the value of the validity dimension's
		''' CustomInteger01, read from the cache. Example: with a validity value of 30, the due date
		''' is 30 days after the document date. A missing date or a zero validity stores
		''' Date.MinValue.
		''' </summary>
		Public Overrides Sub SetDateDue()
			Try
				Dim dateDocument As Date = CType(Properties("SalesDocument_Date").Value, Date)
				Dim idValidityPeriodDimension As Long = CType(Properties("SalesDocument_Offer_Validity_Dimension_ID").Value, Long)
				If dateDocument = Nothing OrElse idValidityPeriodDimension = 0 Then
					Properties("SalesDocument_DateDue").ManagedValue = Date.MinValue
				Else
					Properties("SalesDocument_DateDue").ManagedValue = dateDocument.AddDays(Portal.Cache.GetItemDecimal(idValidityPeriodDimension, "[{Dimension_CustomInteger01}]"))
				End If
			Catch exc As Exception
				Portal.Trace.Log(exc.Message, Me)
			End Try
		End Sub

		Protected Overrides Sub SetAutoNumberFilter()
			MyBase.SetAutoNumberFilter()
			' Overrides whatever filter the base class set, so offers draw numbers from the
			' offer-specific sequence.
			Properties("Runtime_AutoNumberFilter").ManagedValue = "SalesDocument_Number_Offer"
		End Sub

		Protected Overrides Sub OnSaveInternal(ByVal dbs As Database.DBScript, ByVal propertyResolver As Hashtable)
			MyBase.OnSaveInternal(dbs, propertyResolver)

			' Runs only when the budget flag or the project changed in this save, and only when
			' the flag ends up true.
			If Properties("SalesDocument_Offer_BudgetRelevant").HasChanged OrElse Properties("SalesDocument_Project_ID").HasChanged Then
				If CType(Properties("SalesDocument_Offer_BudgetRelevant").Value, Boolean) Then
					Dim projectId As Long = CType(Properties("SalesDocument_Project_ID").Value, Long)
					Dim projectBoId As Long = Portal.GetItemBOID(projectId)
					' Sibling offers are cleared only when the project is an Opportunity.
					If projectId <> 0 AndAlso projectBoId = Constants.Projects.Objects.Opportunity.Id Then
						' Selects other non-deleted offers of the same business object in the same
						' project. An unsaved offer has ID 0, so a resolver string stands in for
						' the ID that the script will assign, which keeps the new row out of the
						' result.
						Dim sql As String = $"SELECT SalesDocument_ID, SalesDocument_BOID FROM terpSalesDocuments
 WHERE SalesDocument_Project_ID = {projectId} AND SalesDocument_BOID = {BusinessObject.ID}
 AND SalesDocument_ID <> {If(ID <> 0, ID.ToString(), BW2Browser.BusinessObjects.ResolveID.GetResolverString(dbs, GUID))} AND SalesDocument_Edit_Status_Dimension_ID <> {SalesPurchaseBase.DocumentEditStatus.ID.Deleted}"
						dbs.AddSelect("OpportunityOffers", sql)
						' The UPDATE and the server events run inside this IF, once per row of the
						' OpportunityOffers result set, through the ForEach tokens. This leaves
						' the saved offer as the only budget-relevant one in the opportunity.
						dbs.AddIf(DBCondition.NonEmpty, "OpportunityOffers")
						dbs.AddSQL("UPDATE terpSalesDocuments SET SalesDocument_Offer_BudgetRelevant = 0" &
						" WHERE SalesDocument_ID = [{ForEach.ResultSet.OpportunityOffers.SalesDocument_ID}]")
						Portal.CurrentInstance.PostServerEvent(dbs, ServerEventEnum.UpdateEvent, "[{ForEach.ResultSet.OpportunityOffers.SalesDocument_ID}]", "[{ForEachOther.SalesDocument_BOID}]", Long.MaxValue, Long.MaxValue, "", "")
						dbs.AddEndIf()
					End If
				End If
			End If
		End Sub

#End Region

	End Class
End Namespace
