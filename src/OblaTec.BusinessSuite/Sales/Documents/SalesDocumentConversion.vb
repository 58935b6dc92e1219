' Converts one sales document into another sales document type by extending the shared conversion
' base with sales-specific line copying, status setup and database checks. ConvertDocumentsToDbs
' registers a set of handlers chosen from TargetDocumentCode and SourceDocumentCode, runs the base
' conversion, and removes the same handlers in a Finally block. During the run, CopyDocumentItem
' sends each source line to the product or discount copier, and both copiers queue their writes
' into the shared DBScript. The Before/After handlers add SQL checks and updates to that script,
' and the AfterDocumentCopy handlers set header fields on the new document. PreserveOfferPrices is
' shared state: the offer handler sets it before the lines are copied, and the price logic reads
' it.
Imports OblaTec.BusinessSuite.Sales.Documents.Base
Imports OblaTec.BusinessSuite.Sales.Documents.Items
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents.Items
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Global
Imports System
Imports System.Collections.Generic
Imports System.Text

Namespace Sales.Documents
''' <summary>
''' Sales-specific conversion. Most behaviour comes from the base class; this class supplies the
''' "Sales" prefix, the item business object lists and the event handlers.
''' </summary>
Public Class SalesDocumentConversion
	Inherits SalesPurchaseBase.Documents.Conversion

	Public Sub New(ByVal Application As BW2Browser.Application, ByVal Portal As BW2Browser.Portal, ByVal aSourceDocumentBoGuid As String, ByVal aTargetDocumentBoGuid As String)
		MyBase.New(Application, Portal, aSourceDocumentBoGuid, aTargetDocumentBoGuid)
	End Sub

	''' <summary>
	''' Used to build property and column names. For example, "Sales" &amp;
	''' "Document_ConfirmationDate" gives "SalesDocument_ConfirmationDate", and it is also passed to
	''' ProductBase.UpdateQuantity.
	''' </summary>
	Protected Overrides ReadOnly Property Prefix() As String
		Get
			Return "Sales"
		End Get
	End Property

	''' <summary>
	''' Every document created by this conversion starts in the InProcess edit status.
	''' </summary>
	Protected Overrides ReadOnly Property NewDocumentEditStatus() As Long
		Get
			Return DocumentBase.DocumentStatus.ID.InProcess
		End Get
	End Property

	''' <summary>
	''' Read by the base class. None of these GUIDs is handled in CopyDocumentItem below, so lines
	''' of these types are processed only by the base class.
	''' </summary>
	Protected Overrides ReadOnly Property BinaryCopyItemBOGuids() As String()
		Get
			Return New String() {"cca7a878-b47d-4e41-a2e5-b859a1147deb", "2dba2c25-5469-44b1-8f3c-be8ebd1ea004", "0c039906-b346-47de-9337-dc722dc7a5fe"}
		End Get
	End Property

	''' <summary>
	''' These are exactly the three GUIDs that CopyDocumentItem dispatches on. A line of any other
	''' type that reaches CopyDocumentItem produces no target line.
	''' </summary>
	Protected Overrides ReadOnly Property CopyItemBOGuids() As String()
		Get
			Return New String() {"2302b62e-6a2e-4d5c-b2de-599054c823e8", "02828481-72fe-4fc4-b90c-e6c9b03adcac", "d4dff730-df13-4574-a6c3-d61c80693d06"}
		End Get
	End Property

	''' <summary>
	''' Only Offer sources use a different rule: their price preservation comes from
	''' PreserveOfferPrices, which BeforeCopyItems_SourceOffer decides from the offer's validity
	''' period.
	''' </summary>
	Protected Overrides ReadOnly Property PreserveAllPrices() As Boolean
		Get
			If SourceDocumentCode = "Offer" Then
				Return PreserveOfferPrices
			Else
				Return MyBase.PreserveAllPrices
			End If
		End Get
	End Property

	''' <summary>
	''' Defaults to False. It is only written by BeforeCopyItems_SourceOffer and only read through
	''' PreserveAllPrices.
	''' </summary>
	Protected Overridable Property PreserveOfferPrices() As Boolean

	''' <summary>
	''' Exactly one target branch applies, then the common TargetAll handler is added after it, and
	''' the offer handlers are added only for Offer sources. RemoveDefaultHandlers must mirror this
	''' branch for branch.
	''' </summary>
	Protected Overridable Sub AddDefaultHandlers()
		If TargetDocumentCode = "Invoice" Then
			AddHandler BeforeCopyItemsDelegate, AddressOf BeforeCopyItems_TargetInvoice
			AddHandler AfterCreateDocumentDelegate, AddressOf AfterDocumentCopy_TargetInvoice
			AddHandler AfterCopyItemsDelegate, AddressOf AfterCopyItems_TargetInvoice
		ElseIf TargetDocumentCode = "DeliveryNote" Then
			AddHandler BeforeCopyItemsDelegate, AddressOf BeforeCopyItems_TargetDeliveryNote
			AddHandler AfterCreateDocumentDelegate, AddressOf AfterDocumentCopy_TargetDeliveryNote
		ElseIf TargetDocumentCode = "Order" Then
			AddHandler AfterCreateDocumentDelegate, AddressOf AfterDocumentCopy_TargetOrder
		Else
			AddHandler AfterCreateDocumentDelegate, AddressOf AfterDocumentCopy_TargetOther
		End If
		AddHandler AfterCreateDocumentDelegate, AddressOf AfterDocumentCopy_TargetAll

		If SourceDocumentCode = "Offer" Then
			AddHandler AfterCopyItemsDelegate, AddressOf AfterCopyItems_SourceOffer
			AddHandler BeforeCopyItemsDelegate, AddressOf BeforeCopyItems_SourceOffer
		End If
	End Sub

	''' <summary>
	''' The branch conditions must match AddDefaultHandlers. If TargetDocumentCode or
	''' SourceDocumentCode changed between the two calls, the handlers that were added would stay
	''' attached.
	''' </summary>
	Protected Overridable Sub RemoveDefaultHandlers()
		If TargetDocumentCode = "Invoice" Then
			RemoveHandler AfterCopyItemsDelegate, AddressOf AfterCopyItems_TargetInvoice
			RemoveHandler AfterCreateDocumentDelegate, AddressOf AfterDocumentCopy_TargetInvoice
			RemoveHandler BeforeCopyItemsDelegate, AddressOf BeforeCopyItems_TargetInvoice
		ElseIf TargetDocumentCode = "DeliveryNote" Then
			RemoveHandler BeforeCopyItemsDelegate, AddressOf BeforeCopyItems_TargetDeliveryNote
			RemoveHandler AfterCreateDocumentDelegate, AddressOf AfterDocumentCopy_TargetDeliveryNote
		ElseIf TargetDocumentCode = "Order" Then
			RemoveHandler AfterCreateDocumentDelegate, AddressOf AfterDocumentCopy_TargetOrder
		Else
			RemoveHandler AfterCreateDocumentDelegate, AddressOf AfterDocumentCopy_TargetOther
		End If
		RemoveHandler AfterCreateDocumentDelegate, AddressOf AfterDocumentCopy_TargetAll

		If SourceDocumentCode = "Offer" Then
			RemoveHandler AfterCopyItemsDelegate, AddressOf AfterCopyItems_SourceOffer
			RemoveHandler BeforeCopyItemsDelegate, AddressOf BeforeCopyItems_SourceOffer
		End If
	End Sub

	''' <summary>
	''' Wraps the base conversion so the handlers exist only for this call. The Finally block
	''' detaches them even when the base conversion throws, so a later call on the same instance
	''' does not run every handler twice.
	''' </summary>
	Public Overrides Function ConvertDocumentsToDbs(ByVal originalDocumentIds As IEnumerable(Of Long), ByVal lineRestrictions As List(Of Long), ByVal quantityCorrections As Dictionary(Of Long, Decimal), ByVal dbs As DBScript) As String
		' If the base call throws, the exception propagates after cleanup and this value is never
		' returned.
		Dim result As String = Nothing
		Try
			AddDefaultHandlers()
			result = MyBase.ConvertDocumentsToDbs(originalDocumentIds, lineRestrictions, quantityCorrections, dbs)
		Finally
			RemoveDefaultHandlers()
		End Try
		Return result
	End Function

	''' <summary>
	''' Routes each source line by its business object GUID. The first GUID goes to the product
	''' copier and the other two go to the discount copier; lines with any other GUID are silently
	''' skipped.
	''' </summary>
	Protected Overrides Sub CopyDocumentItem(ByVal sbi As SalesPurchaseBase.Documents.DocumentBase, ByVal tbi As SalesPurchaseBase.Documents.DocumentBase, ByVal sourceLine As BusinessItem, ByVal quantityCorrections As Dictionary(Of Long, Decimal), ByVal dbs As DBScript)
		If sourceLine.BusinessObject.GUID = "2302b62e-6a2e-4d5c-b2de-599054c823e8" Then
			CopyProductDocumentItem(sbi, tbi, sourceLine, quantityCorrections, dbs)
		ElseIf sourceLine.BusinessObject.GUID = "d4dff730-df13-4574-a6c3-d61c80693d06" _
		OrElse sourceLine.BusinessObject.GUID = "02828481-72fe-4fc4-b90c-e6c9b03adcac" Then
			CopyDiscountItem(sbi, tbi, sourceLine, dbs)
		End If

	End Sub

	''' <summary>
	''' Creates a target discount line from a source line and queues it into dbs. It copies
	''' identity, accounting and discount fields but not quantity, product or price, then returns
	''' the new line's GUID.
	''' </summary>
	Protected Overridable Function CopyDiscountItem(ByVal sbi As DocumentBase, ByVal tbi As DocumentBase, ByVal sourceLine As BW2Browser.BusinessObjects.BusinessItem, ByVal dbs As DBScript) As String
		Dim targetLine As SalesPurchaseBase.Documents.Items.DocumentItemBase

		' Fixed field list for discount lines. Fields missing on the source are skipped by the
		' Exists check below.
		Dim dis() As String = New String() {"SalesDocumentItem_Priority_Dimension_ID", "SalesDocumentItem_Flag_Dimension_ID", "SalesDocumentItem_NodeOrder", "SalesDocumentItem_NodeNumber", "SalesDocumentItem_Taxcode_ID", "SalesDocumentItem_FinancialAccount_ID", "SalesDocumentItem_BusinessUnit_Dimension_ID", "SalesDocumentItem_CostUnit_ID", "SalesDocumentItem_ProfitCenter_Dimension_ID", "SalesDocumentItem_IncludeInSum", "SalesDocumentItem_IsOption", "SalesDocumentItem_DiscountPercent", "SalesDocumentItem_Discount", "SalesDocumentItem_Description", "SalesDocumentItem_Name", "SalesDocumentItem_Name2", "SalesDocumentItem_SourceOffer_SalesDocumentItem_ID", "SalesDocumentItem_SourceOrder_SalesDocumentItem_ID", "SalesDocumentItem_SourceDeliveryNote_SalesDocumentItem_ID", "SalesDocumentItem_SourceRental_SalesDocumentItem_ID", "SalesDocumentItem_SourceAbo_SalesDocumentItem_ID"}
		Dim sourceProperty As String


		targetLine = CType(tbi.CreateItem(sourceLine.BusinessObject.GUID, False), SalesPurchaseBase.Documents.Items.DocumentItemBase)
		' Set before any property is written, so the property writes below run with totals refresh
		' switched off.
		targetLine.DoNotRefreshTotals = True

		' An unsaved target document has ID 0. In that case the foreign key is given as a
		' ResolveID built from the document's UniqueId instead of a numeric ID.
		If tbi.ID <> 0 Then
			targetLine.Properties("SalesDocumentItem_SalesDocument_ID").Value = tbi.ID
		Else
			targetLine.Properties("SalesDocumentItem_SalesDocument_ID").Value = New ResolveID(tbi.UniqueId, True)
		End If
		SetDocumentItemParentItemId(sourceLine, targetLine)

		' Explicit fields are copied first. The generic loop below handles only properties outside
		' the SalesDocumentItem_ and Item_ namespaces, so the two loops do not overlap.
		For Each sourceProperty In dis
			If sourceLine.Properties.Exists(sourceProperty) Then
				targetLine.Properties(sourceProperty).Value = sourceLine.Properties(sourceProperty).Value
			End If
		Next

		For Each prop As BusinessProperty In targetLine.Properties.GetProperties()
			' Copies every writable property by name, such as additional custom fields. It relies
			' on the source line exposing a property with the same name.
			If Not prop.Name.StartsWith("SalesDocumentItem_") AndAlso Not prop.Name.StartsWith("Item_") AndAlso Not prop.ReadOnly Then
				prop.Value = sourceLine.Properties(prop.Name).Value
			End If
		Next

		' Example: with Prefix "Sales" and SourceDocumentCode "Offer", this builds
		' "SalesDocumentItem_SourceOffer_SalesDocumentItem_ID", which links the new line back to
		' the line it came from.
		Dim sourceLinePropertyName As String = Prefix & "DocumentItem_Source" & SourceDocumentCode & "_" & Prefix & "DocumentItem_ID"
		If targetLine.Properties.Exists(sourceLinePropertyName) Then targetLine.Properties(sourceLinePropertyName).Value = sourceLine.ID
		' Called before the save, so any handler can still change targetLine before it is written
		' to the script.
		OnItemCreated(tbi, sbi, sourceLine, targetLine)
		targetLine.SaveAndCloseToDBScript(dbs, False)
		Return targetLine.GUID
	End Function

	''' <summary>
	''' Copies a product line with quantity, dates, prices and quantity corrections. After saving
	''' it, the method asks ProductBase.UpdateQuantity to recompute quantities for the new line.
	''' </summary>
	Protected Overridable Function CopyProductDocumentItem(ByVal sbi As DocumentBase, ByVal tbi As DocumentBase, ByVal sourceLine As BW2Browser.BusinessObjects.BusinessItem, ByVal quantityCorrections As Dictionary(Of Long, Decimal), ByVal dbs As DBScript) As String
		Dim targetLine As SalesPurchaseBase.Documents.Items.DocumentItemBase
		' ExplicitPrizing and Prize are deliberately absent here. They are set by the price rules
		' below, so this list cannot overwrite them.
		Dim afields() As String = New String() {"SalesDocumentItem_Product_ID", "SalesDocumentItem_ProductVariant_ID", "SalesDocumentItem_RequiresDelivery", "SalesDocumentItem_Quantity", "SalesDocumentItem_PrizeDimension", "SalesDocumentItem_Priority_Dimension_ID", "SalesDocumentItem_Flag_Dimension_ID", "SalesDocumentItem_NodeOrder", "SalesDocumentItem_NodeNumber", "SalesDocumentItem_Project_ID", "SalesDocumentItem_ProjectTask_ID", "SalesDocumentItem_Taxcode_ID", "SalesDocumentItem_FinancialAccount_ID", "SalesDocumentItem_BusinessUnit_Dimension_ID", "SalesDocumentItem_CostUnit_ID", "SalesDocumentItem_ProfitCenter_Dimension_ID", "SalesDocumentItem_DeliveryDate", "SalesDocumentItem_TargetDeliveryDate", "SalesDocumentItem_WishDeliveryDate", "SalesDocumentItem_Description", "SalesDocumentItem_Name", "SalesDocumentItem_Name2", "SalesDocumentItem_Reference", "SalesDocumentItem_Personnel_ID", "SalesDocumentItem_IncludeInSum", "SalesDocumentItem_IsOption", "SalesDocumentItem_Warehouse_ID", "SalesDocumentItem_SourceOffer_SalesDocumentItem_ID", "SalesDocumentItem_SourceOrder_SalesDocumentItem_ID", "SalesDocumentItem_SourceDeliveryNote_SalesDocumentItem_ID", "SalesDocumentItem_SourceRental_SalesDocumentItem_ID", "SalesDocumentItem_SourceAbo_SalesDocumentItem_ID"}
		targetLine = CType(tbi.CreateItem(sourceLine.BusinessObject.GUID, False), SalesPurchaseBase.Documents.Items.DocumentItemBase)

		targetLine.DoNotRefreshTotals = True

		If tbi.ID = 0 Then
			targetLine.Properties("SalesDocumentItem_SalesDocument_ID").Value = New ResolveID(tbi.UniqueId, True)
		Else
			targetLine.Properties("SalesDocumentItem_SalesDocument_ID").Value = tbi.ID
		End If
		SetDocumentItemParentItemId(sourceLine, targetLine)

		' Price mode: PreserveAllPrices forces explicit pricing. Otherwise PreserveExplicitPrices
		' keeps the source line's own flag. If neither is set, the value that CreateItem gave the
		' new line stays in place.
		If PreserveAllPrices Then
			targetLine.Properties("SalesDocumentItem_ExplicitPrizing").Value = True
		ElseIf PreserveExplicitPrices Then
			targetLine.Properties("SalesDocumentItem_ExplicitPrizing").Value = sourceLine.Properties("SalesDocumentItem_ExplicitPrizing").Value
		End If

		For Each sourceProperty As String In afields
			If sourceLine.Properties.Exists(sourceProperty) Then
				targetLine.Properties(sourceProperty).Value = sourceLine.Properties(sourceProperty).Value
			End If
		Next

		' For Order targets, a past target delivery date is moved to today. Example: a date three
		' days ago becomes today; next week's date is kept. An unset date equals Nothing
		' (Date.MinValue) and is left unchanged.
		If TargetDocumentCode = "Order" Then
			Dim targetDeliveryDate As Date = CDate(targetLine.Properties("SalesDocumentItem_TargetDeliveryDate").Value)
			If targetDeliveryDate > Nothing AndAlso targetDeliveryDate < Date.Today Then targetLine.Properties("SalesDocumentItem_TargetDeliveryDate").ManagedValue = Date.Today
		End If

		For Each prop As BusinessProperty In targetLine.Properties.GetProperties()
			If Not prop.Name.StartsWith("SalesDocumentItem_") AndAlso Not prop.Name.StartsWith("Item_") AndAlso Not prop.ReadOnly Then
				prop.Value = sourceLine.Properties(prop.Name).Value
			End If
		Next

		Dim sourceLinePropertyName As String = Prefix & "DocumentItem_Source" & SourceDocumentCode & "_" & Prefix & "DocumentItem_ID"
		If targetLine.Properties.Exists(sourceLinePropertyName) Then targetLine.Properties(sourceLinePropertyName).Value = sourceLine.ID

		' Reads the flag as decided above. Only explicitly priced lines carry over the source
		' price and discount percent; other lines keep the price the new line was created with.
		If CBool(targetLine.Properties("SalesDocumentItem_ExplicitPrizing").Value) Then
			targetLine.Properties("SalesDocumentItem_Prize").Value = sourceLine.Properties("SalesDocumentItem_Prize").Value
			targetLine.Properties("SalesDocumentItem_DiscountPercent").Value = sourceLine.Properties("SalesDocumentItem_DiscountPercent").Value
		End If

		' A null dictionary or a missing key leaves the copied quantity as it is. Example: source
		' quantity 10 with correction 6 writes 6; a correction of 10 changes nothing.
		If quantityCorrections IsNot Nothing AndAlso quantityCorrections.ContainsKey(sourceLine.ID) Then
			Dim correctedQuantity As Decimal = quantityCorrections(sourceLine.ID)
			Dim originalQuantity As Decimal = CDec(sourceLine.Properties("SalesDocumentItem_Quantity").Value)
			If correctedQuantity <> originalQuantity Then
				targetLine.Properties("SalesDocumentItem_Quantity").Value = correctedQuantity
			End If
		End If

		OnItemCreated(tbi, sbi, sourceLine, targetLine)
		targetLine.SaveAndCloseToDBScript(dbs, False)
		' Runs after the line is queued, using a resolver string for the new line's GUID, because
		' the line may not have a database ID yet.
		SalesPurchaseBase.Documents.Items.ProductBase.UpdateQuantity(dbs, Prefix, TargetDocumentCode, ResolveID.GetResolverString(dbs, targetLine.GUID), False)
		Return targetLine.GUID
	End Function

	''' <summary>
	''' A parent ID of 0 marks a top-level line. Otherwise the new line's parent is looked up in
	''' sourceIdToTargetGuidMap, so the parent source line must already have been copied in this
	''' run.
	''' </summary>
	Protected Overridable Sub SetDocumentItemParentItemId(ByVal sourceLine As BusinessItem, ByVal targetLine As SalesPurchaseBase.Documents.Items.DocumentItemBase)
		Dim sourceParentItemId As Long = CLng(sourceLine.Properties("SalesDocumentItem_Parent_SalesDocumentItem_ID").Value)
		If sourceParentItemId <> 0 Then
			targetLine.Properties("SalesDocumentItem_Parent_SalesDocumentItem_ID").Value = New ResolveID(New Nortavex.ObjectModel.ItemUniqueId(sourceIdToTargetGuidMap(sourceParentItemId)))
		End If
	End Sub

	''' <summary>
	''' Decides PreserveOfferPrices before the lines are copied. An offer that is still valid today
	''' always keeps its prices; otherwise the registry setting decides.
	''' </summary>
	Protected Sub BeforeCopyItems_SourceOffer(ByVal tbi As BusinessItem, ByVal sbi As BusinessItem, ByVal lineRestrictions As List(Of Long), ByVal quantityCorrections As Dictionary(Of Long, Decimal), ByVal dbs As DBScript)
		Dim validityDimensionId As Long = sbi.Properties("SalesDocument_Offer_Validity_Dimension_ID").ValueAsInt64
		If validityDimensionId <> 0 Then
			' The validity dimension's CustomInteger01 value is used as the number of days the
			' offer stays valid.
			Dim offerValidityDays As Integer = CType(portal.Cache.GetCachedValue(validityDimensionId, "Dimension_CustomInteger01"), Integer)
			Dim offerDate As Date = sbi.Properties("SalesDocument_Date").ValueAsDateTime
			' Example: an offer dated 10 days ago with 14 validity days is valid until 4 days from
			' now, so its prices are kept. With 7 days it has expired. A future-dated offer also
			' fails this test.
			If offerDate <= Date.Today AndAlso offerDate.AddDays(offerValidityDays) >= Date.Today Then
				PreserveOfferPrices = True
				Return
			End If
		End If
		' Fallback when there is no validity dimension or the offer is outside its window: prices
		' are kept unless the registry asks for recalculation.
		PreserveOfferPrices = Not Nortavex.Business.Constants.Sales.Registry.RecalculateSalesOfferPricesWhenProcessingToSalesDocuments.Value
	End Sub

	Protected Sub AfterCopyItems_SourceOffer(ByVal tbi As BusinessItem, ByVal sbi As BusinessItem, ByVal lineRestrictions As List(Of Long), ByVal quantityCorrections As Dictionary(Of Long, Decimal), ByVal dbs As DBScript)
		' Marks the source offer Closed once its lines have been copied.
		sbi.Properties("SalesDocument_Edit_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.DocumentEditStatus.ID.Closed
		' Queued after all lines are saved, so it overrides the IncludeInSum values copied from
		' the offer and counts every line of the new document in its totals.
		dbs.AddSQL("UPDATE terpSalesDocumentsItems SET SalesDocumentItem_IncludeInSum = 1 WHERE SalesDocumentItem_SalesDocument_ID=" & ResolveID.GetResolverString(dbs, tbi.GUID))
	End Sub

	''' <summary>
	''' Queues two NonEmpty checks before delivery note lines are copied. Each check's query is
	''' labelled by the AddMark call before it, and the mark is reset to empty afterwards.
	''' </summary>
	Protected Sub BeforeCopyItems_TargetDeliveryNote(ByVal tbi As BusinessItem, ByVal sbi As BusinessItem, ByVal lineRestrictions As List(Of Long), ByVal quantityCorrections As Dictionary(Of Long, Decimal), ByVal dbs As DBScript)
		Dim sql As New StringBuilder()

		' Finds lines in documents of the target type that already reference one of this source's
		' discount lines with a non-zero discount. With lineRestrictions, only the selected source
		' lines are considered.
		sql.Append("SELECT SalesDocumentItem_ID FROM terpSalesDocumentsItems")
		sql.Append(" JOIN terpSalesDocuments ON SalesDocumentItem_SalesDocument_ID = SalesDocument_ID")
		sql.Append(" WHERE SalesDocument_BOID = ").Append(portal.GetItemIDbyGUID(Me.targetDocumentBoGuid))
		sql.Append(" AND SalesDocumentItem_Source").Append(SourceDocumentCode).Append("_SalesDocumentItem_ID IN (")
			sql.Append("SELECT sourceLines.SalesDocumentItem_ID FROM terpSalesDocumentsItems sourceLines")
			sql.Append(" WHERE sourceLines.SalesDocumentItem_SalesDocument_ID = ").Append(sbi.ID)
			sql.Append(" AND sourceLines.SalesDocumentItem_BOID IN (").Append(portal.GetItemIDbyGUID("d4dff730-df13-4574-a6c3-d61c80693d06"))
			sql.Append(",").Append(portal.GetItemIDbyGUID("02828481-72fe-4fc4-b90c-e6c9b03adcac")).Append(")")
			sql.Append(" AND sourceLines.SalesDocumentItem_Discount <> 0")
			' A null or empty restriction list means all lines of the source document are
			' considered.
			If lineRestrictions IsNot Nothing AndAlso lineRestrictions.Count > 0 Then
				sql.Append(" AND sourceLines.SalesDocumentItem_ID IN (")
					sql.Append(TextConverter.Join(lineRestrictions.ToArray(), ","))
				sql.Append(")")
			End If
		sql.Append(")")

		dbs.AddMark("TargetDocumentShouldIncludeFixDiscountLinesOnce")
		dbs.AddCheck(CheckType.NonEmpty, sql.ToString())
		dbs.AddMark("")

		' Setting Length to 0 empties the builder so it can be reused for the second query.
		sql.Length = 0
		' Finds documents of the 7265cc81 business object that hold lines taken directly from this
		' source's lines (with no delivery note link) and that already show a delivered quantity
		' above zero.
		sql.Append("SELECT invoices.SalesDocument_ID FROM terpSalesDocumentsItems orderLines")
		sql.Append(" JOIN terpSalesDocumentsItems invoiceLines ON invoiceLines.SalesDocumentItem_Source").Append(SourceDocumentCode).Append("_SalesDocumentItem_ID = orderLines.SalesDocumentItem_ID")
			sql.Append(" AND invoiceLines.SalesDocumentItem_SourceDeliveryNote_SalesDocumentItem_ID IS NULL")
		sql.Append(" JOIN terpSalesDocuments invoices ON invoiceLines.SalesDocumentItem_SalesDocument_ID = invoices.SalesDocument_ID")
		sql.Append(" WHERE orderLines.SalesDocumentItem_SalesDocument_ID = ").Append(sbi.ID)
		sql.Append(" AND invoices.SalesDocument_BOID = ").Append(portal.GetItemIDbyGUID("7265cc81-e817-4790-a3eb-3a7a048498ce"))
		sql.Append(" AND invoiceLines.SalesDocumentItem_Delivered_Quantity > 0")

		dbs.AddMark("DeliveryNoteCannotBeCreatedDueToPackedInvoice")
		dbs.AddCheck(CheckType.NonEmpty, sql.ToString())
		dbs.AddMark("")
	End Sub

	''' <summary>
	''' Invoice target: the same discount-line check as for delivery notes, plus a source-specific
	''' check that stops a line from being invoiced both directly and through a delivery note.
	''' </summary>
	Protected Sub BeforeCopyItems_TargetInvoice(ByVal tbi As BusinessItem, ByVal sbi As BusinessItem, ByVal lineRestrictions As List(Of Long), ByVal quantityCorrections As Dictionary(Of Long, Decimal), ByVal dbs As DBScript)

		Dim sql As New StringBuilder()

		sql.Append("SELECT SalesDocumentItem_ID FROM terpSalesDocumentsItems")
		sql.Append(" JOIN terpSalesDocuments ON SalesDocumentItem_SalesDocument_ID = SalesDocument_ID")
		sql.Append(" WHERE SalesDocument_BOID = ").Append(portal.GetItemIDbyGUID(Me.targetDocumentBoGuid))
		sql.Append(" AND SalesDocumentItem_Source").Append(Me.SourceDocumentCode).Append("_SalesDocumentItem_ID IN (")
			sql.Append("SELECT sourceLines.SalesDocumentItem_ID FROM terpSalesDocumentsItems sourceLines")
			sql.Append(" WHERE sourceLines.SalesDocumentItem_SalesDocument_ID = ").Append(sbi.ID)
			sql.Append(" AND sourceLines.SalesDocumentItem_BOID IN (").Append(portal.GetItemIDbyGUID("d4dff730-df13-4574-a6c3-d61c80693d06"))
			sql.Append(",").Append(portal.GetItemIDbyGUID("02828481-72fe-4fc4-b90c-e6c9b03adcac")).Append(")")
			sql.Append(" AND sourceLines.SalesDocumentItem_Discount <> 0")
			If lineRestrictions IsNot Nothing AndAlso lineRestrictions.Count > 0 Then
				sql.Append(" AND sourceLines.SalesDocumentItem_ID IN (")
					sql.Append(TextConverter.Join(lineRestrictions.ToArray(), ","))
				sql.Append(")")
			End If
		sql.Append(")")

		dbs.AddMark("TargetDocumentShouldIncludeFixDiscountLinesOnce")
		dbs.AddCheck(CheckType.NonEmpty, sql.ToString())
		dbs.AddMark("")

		sql.Clear()

		' Only DeliveryNote and Order sources get the second check; other sources skip it.
		If Me.SourceDocumentCode = "DeliveryNote" Then


			dbs.AddMark("DeliveryNoteWithInvoicedSalesOrdersCannotBeInvoiced")
			' Finds selected delivery note lines whose order line also appears on a non-deleted
			' document of the 7265cc81 business object directly, that is without a delivery note
			' reference.
			sql.Append("SELECT deliveryNoteLines.SalesDocumentItem_ID FROM terpSalesDocumentsItems deliveryNoteLines")
			sql.Append(" JOIN terpSalesDocumentsItems deliveredOrderLines ON deliveryNoteLines.SalesDocumentItem_SourceOrder_SalesDocumentItem_ID = deliveredOrderLines.SalesDocumentItem_ID")
			sql.Append(" JOIN terpSalesDocuments orders ON deliveredOrderLines.SalesDocumentItem_SalesDocument_ID = orders.SalesDocument_ID")
			sql.Append(" JOIN terpSalesDocumentsItems invoiceLines ON invoiceLines.SalesDocumentItem_SourceOrder_SalesDocumentItem_ID = deliveredOrderLines.SalesDocumentItem_ID AND invoiceLines.SalesDocumentItem_SourceDeliveryNote_SalesDocumentItem_ID IS NULL")
			sql.Append(" JOIN terpSalesDocuments invoices ON invoiceLines.SalesDocumentItem_SalesDocument_ID = invoices.SalesDocument_ID")
			sql.Append(" WHERE deliveryNoteLines.SalesDocumentItem_SalesDocument_ID = ").Append(sbi.ID)
			If lineRestrictions IsNot Nothing AndAlso lineRestrictions.Count > 0 Then
				sql.Append(" AND deliveryNoteLines.SalesDocumentItem_ID IN (")
					sql.Append(TextConverter.Join(lineRestrictions.ToArray(), ","))
				sql.Append(")")
			End If
			sql.Append(" AND invoices.SalesDocument_Edit_Status_Dimension_ID <> ").Append(SalesPurchaseBase.DocumentEditStatus.ID.Deleted)
			sql.Append(" AND orders.SalesDocument_Edit_Status_Dimension_ID <> ").Append(SalesPurchaseBase.DocumentEditStatus.ID.Deleted)
			sql.Append(" AND invoices.SalesDocument_BOID = ").Append(portal.GetItemIDbyGUID("7265cc81-e817-4790-a3eb-3a7a048498ce"))
			sql.Append(" AND orders.SalesDocument_BOID = ").Append(portal.GetItemIDbyGUID("1acef6e3-dc4c-4fc3-8789-a2896089b74d"))

			dbs.AddCheck(CheckType.NonEmpty, sql.ToString())
			dbs.AddMark("")

			' Gives the delivery note an initial NotInvoiced status, but only when the status is
			' still NULL, so an existing status is never overwritten.
			dbs.AddSQL("UPDATE terpSalesDocuments SET SalesDocument_Invoice_Status_Dimension_ID = " & SalesPurchaseBase.InvoiceStatus.ID.NotInvoiced & " WHERE SalesDocument_ID = " & sbi.ID & " AND SalesDocument_Invoice_Status_Dimension_ID IS NULL")

		ElseIf Me.SourceDocumentCode = "Order" Then

			dbs.AddMark("SalesOrderWithInvoicedDeliveryNoteCannotBeInvoiced")
			' The reverse case: finds selected order lines that were delivered through delivery
			' note lines which were then invoiced, ignoring deleted documents on either side.
			sql.Append("SELECT deliveryNoteLines.SalesDocumentItem_ID FROM terpSalesDocumentsItems deliveryNoteLines")
			sql.Append(" JOIN terpSalesDocumentsItems deliveredOrderLines ON deliveryNoteLines.SalesDocumentItem_SourceOrder_SalesDocumentItem_ID = deliveredOrderLines.SalesDocumentItem_ID")
			sql.Append(" JOIN terpSalesDocuments deliveryNotes ON deliveryNoteLines.SalesDocumentItem_SalesDocument_ID = deliveryNotes.SalesDocument_ID")
			sql.Append(" JOIN terpSalesDocumentsItems invoiceLines ON invoiceLines.SalesDocumentItem_SourceDeliveryNote_SalesDocumentItem_ID = deliveryNoteLines.SalesDocumentItem_ID")
			sql.Append(" JOIN terpSalesDocuments invoices ON invoiceLines.SalesDocumentItem_SalesDocument_ID = invoices.SalesDocument_ID")
			sql.Append(" WHERE deliveredOrderLines.SalesDocumentItem_SalesDocument_ID = ").Append(sbi.ID)
			If lineRestrictions IsNot Nothing AndAlso lineRestrictions.Count > 0 Then
				sql.Append(" AND deliveredOrderLines.SalesDocumentItem_ID IN (")
					sql.Append(TextConverter.Join(lineRestrictions.ToArray(), ","))
				sql.Append(")")
			End If
			sql.Append(" AND invoices.SalesDocument_Edit_Status_Dimension_ID <> ").Append(SalesPurchaseBase.DocumentEditStatus.ID.Deleted)
			sql.Append(" AND deliveryNotes.SalesDocument_Edit_Status_Dimension_ID <> ").Append(SalesPurchaseBase.DocumentEditStatus.ID.Deleted)
			sql.Append(" AND invoices.SalesDocument_BOID = ").Append(portal.GetItemIDbyGUID("7265cc81-e817-4790-a3eb-3a7a048498ce"))
			sql.Append(" AND deliveryNotes.SalesDocument_BOID = ").Append(portal.GetItemIDbyGUID("4bf5a123-8cee-46fa-b135-6c2ea558c3fc"))

			dbs.AddCheck(CheckType.NonEmpty, sql.ToString())
			dbs.AddMark("")

		End If
	End Sub

	''' <summary>
	''' After the lines are copied, sets each new line's delivered quantity from the delivery note
	''' line it references. The inner join means only lines that have a delivery note source are
	''' updated.
	''' </summary>
	Protected Sub AfterCopyItems_TargetInvoice(ByVal tbi As BusinessItem, ByVal sbi As BusinessItem, ByVal lineRestrictions As List(Of Long), ByVal quantityCorrections As Dictionary(Of Long, Decimal), ByVal dbs As DBScript)
		Dim sql As String
		sql = "UPDATE targetLines SET targetLines.SalesDocumentItem_Delivered_Quantity = COALESCE(deliveryNoteLines.SalesDocumentItem_Quantity,0)"
		sql &= " FROM terpSalesDocumentsItems targetLines"
		sql &= " JOIN terpSalesDocumentsItems deliveryNoteLines ON targetLines.SalesDocumentItem_SourceDeliveryNote_SalesDocumentItem_ID = deliveryNoteLines.SalesDocumentItem_ID"
		sql &= " WHERE targetLines.SalesDocumentItem_SalesDocument_ID = " & ResolveID.GetResolverString(dbs, tbi.GUID)
		' Restricted to lines of the business object that CopyDocumentItem sends to
		' CopyProductDocumentItem.
		sql &= " AND targetLines.SalesDocumentItem_BOID = " & portal.GetItemIDbyGUID("2302b62e-6a2e-4d5c-b2de-599054c823e8")
		dbs.AddSQL(sql)
	End Sub

	''' <summary>
	''' Header setup for invoice targets. Delivery status is taken from a delivery note source; for
	''' any other source it is NeedsNoDelivery.
	''' </summary>
	Protected Sub AfterDocumentCopy_TargetInvoice(ByVal tbi As BusinessItem, ByVal sbi As BusinessItem)
		If SourceDocumentCode = "DeliveryNote" Then
			tbi.Properties("SalesDocument_Delivery_Status_Dimension_ID").ManagedValue = sbi.Properties("SalesDocument_Delivery_Status_Dimension_ID")
		Else
			tbi.Properties("SalesDocument_Delivery_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.DeliveryStatus.ID.NeedsNoDelivery
		End If
		tbi.Properties("SalesDocument_Invoice_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.InvoiceStatus.ID.InvoiceCreated
		' The date is set before SetDateDue is called, so the due date is computed from today's
		' date.
		tbi.Properties("SalesDocument_Date").ManagedValue = Date.Today
		CType(tbi, DocumentBase).SetDateDue(True)
		tbi.Properties("SalesDocument_ExpandBomInReports").ManagedValue = False
	End Sub

	''' <summary>
	''' Delivery note targets start as NotDelivered with no invoice status, dated today.
	''' </summary>
	Protected Sub AfterDocumentCopy_TargetDeliveryNote(ByVal tbi As BusinessItem, ByVal sbi As BusinessItem)
		tbi.Properties("SalesDocument_Delivery_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.DeliveryStatus.ID.NotDelivered
		tbi.Properties("SalesDocument_Invoice_Status_Dimension_ID").ManagedValue = Nothing
		tbi.Properties("SalesDocument_Date").ManagedValue = Date.Today
	End Sub

	''' <summary>
	''' Order targets clear the delivery status, start as NotInvoiced and are dated today. A past
	''' header target delivery date is moved to today, in the same way as the line-level rule.
	''' </summary>
	Protected Sub AfterDocumentCopy_TargetOrder(ByVal tbi As BusinessItem, ByVal sbi As BusinessItem)
		tbi.Properties("SalesDocument_Delivery_Status_Dimension_ID").ManagedValue = Nothing
		tbi.Properties("SalesDocument_Invoice_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.InvoiceStatus.ID.NotInvoiced
		tbi.Properties("SalesDocument_Date").ManagedValue = Date.Today
		If CDate(tbi.Properties("SalesDocument_TargetDeliveryDate").Value) < Date.Today Then tbi.Properties("SalesDocument_TargetDeliveryDate").ManagedValue = Date.Today
	End Sub

	''' <summary>
	''' Header setup for any target other than Invoice, DeliveryNote or Order; unlike the other
	''' handlers, it leaves the document date unchanged.
	''' </summary>
	Protected Sub AfterDocumentCopy_TargetOther(ByVal tbi As BusinessItem, ByVal sbi As BusinessItem)
		tbi.Properties("SalesDocument_Delivery_Status_Dimension_ID").ManagedValue = Nothing
		tbi.Properties("SalesDocument_Invoice_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.InvoiceStatus.ID.NotInvoiced
	End Sub

	''' <summary>
	''' Added for every target after the target-specific handler. It keeps the base behaviour,
	''' clears the confirmation date and copies the receiver address from the source document.
	''' </summary>
	Protected Overrides Sub AfterDocumentCopy_TargetAll(ByVal tbi As BusinessItem, ByVal sbi As BusinessItem)
		MyBase.AfterDocumentCopy_TargetAll(tbi, sbi)
		tbi.Properties(Prefix & "Document_ConfirmationDate").ManagedValue = Nothing
		CType(tbi, DocumentBase).SetReceiverAddress(CType(sbi, DocumentBase))
	End Sub

End Class

End Namespace
