' Wizards and conversions that move sales document lines into other documents.
' ProcessTo_ExistingDeliveryNote copies lines into a delivery note that already exists, passing it
' to a conversion together with a starting node order.
' SalesDocumentToExistingDocumentConversionBase reuses such a target instead of creating one,
' leaves saving and closing it to its caller and numbers each new line after the previous one.
' ProcessTo_RentalNote collects a rental object, its product variant and a date range, and
' SalesDocumentToRentalNoteConversion creates a rental note carrying them while skipping lines for
' that variant and the provision-fee product.
Imports System.Collections.Generic
Imports System.Linq
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents.Items
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports BusinessLogic = Nortavex.Business

Namespace Sales.Documents

	Public Class ProcessTo_ExistingDeliveryNote
		Inherits ProcessTo_DeliveryNote

		''' <summary>
		''' The delivery note the wizard was opened from; ProcessTo may replace it with a freshly
		''' opened instance.
		''' </summary>
		Dim targetDocument As SalesPurchaseBase.Documents.DocumentBase

		Protected Overrides Sub OnCreate()
			MyBase.OnCreate()

			' The wizard's parent must be a DocumentBase, or the cast throws.
			Me.targetDocument = CType(Me.Parent, SalesPurchaseBase.Documents.DocumentBase)

			' Runtime_Target_NodeOrder is the starting node order handed to the conversion in
			' GetConversion.
			Me.Properties.Add("Runtime_Target_NodeOrder", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
			Me.Properties.Add("Runtime_Target_Number", BusinessProperty.BusinessPropertyDataTypeEnum.tString)

			Dim boi As BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(BusinessLogic.Constants.Sales.Objects.DeliveryNote.Guid)
			Me.Menus.Item("SaveDocumentItems").CurrentCaption = MyBase.GetCaptionByKey("TransferToDeliveryNote")
			Me.Menus.Item("SaveDocumentItems").PictureID = boi.PictureKey

		End Sub

		Protected Overrides Sub ProcessTo(ByVal documentGuid As String)

			' A closed target is reopened for write only for the copy, closed again even on
			' failure, and then reopened to show the updated note; an open target is used as it
			' is.
			If targetDocument.IsClosed Then
				Try
					' open the document with the same id as local targetDocument object
					targetDocument = DirectCast(OpenItem(targetDocument.ID, BusinessItem.OpenStyle.OpenForWrite, Nothing), SalesPurchaseBase.Documents.DocumentBase)
					MyBase.ProcessTo(documentGuid)
				Finally
					If targetDocument IsNot Nothing AndAlso Not targetDocument.IsClosed Then
						targetDocument.Close()
					End If
				End Try

				' reopen document and show it
				targetDocument = DirectCast(OpenItem(targetDocument.ID, BusinessItem.OpenStyle.OpenForWrite, Nothing), SalesPurchaseBase.Documents.DocumentBase)
				' Reached only after a successful copy, because an exception inside the Try leaves
				' the method after the Finally block.
				targetDocument.Show()
			Else
				MyBase.ProcessTo(documentGuid)
			End If

		End Sub

		Protected Overrides Function GetConversion(ByVal aSourceDocumentBoGuid As String, ByVal aTargetDocumentBoGuid As String) As SalesDocumentConversion
			Dim nodeOrder As Decimal = Properties("Runtime_Target_NodeOrder").ValueAsDecimal
			Return New SalesOrderToExistingDeliveryNoteConversion(Application, Portal, aSourceDocumentBoGuid, aTargetDocumentBoGuid, targetDocument, nodeOrder, Decimal.One)
		End Function

		Protected Overrides Sub OnAfterProcessTo(ByVal targetDocumentGuid As String)
			MyBase.OnAfterProcessTo(targetDocumentGuid)
			' The item grid of the target's form is refreshed only when the target is still open
			' and hosted, so the newly copied lines become visible.
			If targetDocument IsNot Nothing AndAlso targetDocument.IsClosed = False AndAlso targetDocument.Host IsNot Nothing Then
				Dim con As Control = targetDocument.Host.Control("TGSalesDocumentItems")
				If con IsNot Nothing Then
					con.RefreshData()
				End If
			End If
		End Sub

		Protected Overrides Sub SetWizardCaption()
			' Each side is the object's caption followed by its document number, so a source
			' becomes e.g. "Order 1001" before it is placed into the localized template.
			Dim targetBoi As BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(CStr(Properties("Runtime_Target_BusinessObject_Guid").Value))
			Dim SourceBoi As BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(CStr(Properties("Runtime_Source_BusinessObject_Guid").Value))
			Dim msg As New Nortavex.LocalizableMessage("AddItemsToExistingDocument", "Add [{source}] lines to [{target}]")
			msg.SetString("source", SourceBoi.CurrentCaption & " " & Properties("Runtime_Source_Number").ValueAsString)
			msg.SetString("target", targetBoi.CurrentCaption & " " & Properties("Runtime_Target_Number").ValueAsString)
			Host.CurrentCaption = OblaTec.BW2Browser.LocalizableMessageTranslator.Translate(msg)
		End Sub

		Protected Overrides Function GetAlreadyAddedDiscounts() As System.Collections.Generic.IEnumerable(Of Long)
			Dim discountBoIDs = New Long() {BusinessLogic.Constants.Sales.Objects.SubtotalDiscountLine.Id, BusinessLogic.Constants.Sales.Objects.DocumentDiscountLine.Id}
			' Lists the source item ids of subtotal and document discount lines already present in
			' the target as already added, read from the source-link column whose name embeds
			' SourceDocumentCode.
			Dim query As String = "SELECT SalesDocumentItem_Source" & SourceDocumentCode & "_SalesDocumentItem_ID AS Source_SalesDocumentItem_ID " &
								  "FROM terpSalesDocumentsItems WHERE SalesDocumentItem_SalesDocument_ID = " & targetDocument.ID & " AND " &
								  "SalesDocumentItem_BOID IN (" & String.Join(", ", discountBoIDs) & ")"
			Dim table As Table = Portal.GetTableNoCacheUpdate(query)

			Dim list As List(Of Long) = New List(Of Long)()
			For row As Integer = 0 To table.RowCount - 1
				list.Add(table.GetValueAsInt64(row, "Source_SalesDocumentItem_ID"))
			Next

			Return list
		End Function

	End Class

	Public Class ProcessTo_RentalNote
		Inherits ProcessTo_Base

		''' <summary>
		''' Backed by a runtime property rather than a field, so the value also feeds the validation
		''' rule of Runtime_RentalObject_ID.
		''' </summary>
		Public Property RentalObjectProductVariantId As Long
			Get
				Return Properties("Runtime_RentalObject_ProductVariant_ID").ValueAsInt64()
			End Get
			Set(ByVal value As Long)
				Properties("Runtime_RentalObject_ProductVariant_ID").Value = value
			End Set
		End Property

		Public ReadOnly Property RentalObjectId As Long
			Get
				Return Properties("Runtime_RentalObject_ID").ValueAsInt64()
			End Get
		End Property

		Public ReadOnly Property DateStart As Date
			Get
				Return Properties("Runtime_RentalDocument_DateStart").ValueAsDateTime()
			End Get
		End Property

		Public ReadOnly Property DateEnd As Date
			Get
				Return Properties("Runtime_RentalDocument_DateEnd").ValueAsDateTime()
			End Get
		End Property

		Protected Overrides Sub OnCreate()
			MyBase.OnCreate()
			Me.Properties.Add("Runtime_RentalObject_ProductVariant_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)

			Dim prop As BusinessProperty = Me.Properties.Add("Runtime_RentalObject_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
			prop.BrowseGUID = BusinessLogic.Constants.CustomerServices.Objects.RentalObject.Guid
			' The rule's placeholder refers to Runtime_RentalObject_ProductVariant_ID, so which
			' rental objects are accepted depends on the variant set through
			' RentalObjectProductVariantId.
			prop.UserValidationRuleSQL = "RentalObject_ProductVariant_ID = 0[{Runtime_RentalObject_ProductVariant_ID}]"
			prop.RequiresValue = True

			' Both dates are mandatory and default to today, so an untouched form yields a range
			' that starts and ends today.
			Dim propStartDate As BusinessProperty = Me.Properties.Add("Runtime_RentalDocument_DateStart", BusinessProperty.BusinessPropertyDataTypeEnum.tDate)
			propStartDate.RequiresValue = True
			propStartDate.Value = Date.Today

			Dim propEndDate As BusinessProperty = Me.Properties.Add("Runtime_RentalDocument_DateEnd", BusinessProperty.BusinessPropertyDataTypeEnum.tDate)
			propEndDate.RequiresValue = True
			propEndDate.Value = Date.Today
		End Sub

		Protected Overrides Function GetConversion(ByVal aSourceDocumentBoGuid As String, ByVal aTargetDocumentBoGuid As String) As Sales.Documents.SalesDocumentConversion
			' No Application argument is passed; the rental note conversion takes it from the
			' portal.
			Return New SalesDocumentToRentalNoteConversion(Portal, aSourceDocumentBoGuid, RentalObjectId, RentalObjectProductVariantId, DateStart, DateEnd)
		End Function

	End Class

	''' <summary>
	''' Conversion base for adding lines to a document that already exists instead of producing a
	''' new one.
	''' </summary>
	Public Class SalesDocumentToExistingDocumentConversionBase
		Inherits SalesDocumentConversion

		Private m_targetDocument As SalesPurchaseBase.Documents.DocumentBase
		Private m_nodeOrder As Decimal
		''' <summary>
		''' m_nodeOrder holds the node order of the last line placed; m_nodeOrderStep is added
		''' before each new line.
		''' </summary>
		Private m_nodeOrderStep As Decimal

		Public Sub New(ByVal Application As Application, ByVal Portal As Portal, ByVal aSourceDocumentBoGuid As String, ByVal aTargetDocumentBoGuid As String, ByVal targetDocument As SalesPurchaseBase.Documents.DocumentBase, ByVal nodeOrder As Decimal, ByVal nodeOrderStep As Decimal)
			MyBase.New(Application, Portal, aSourceDocumentBoGuid, aTargetDocumentBoGuid)
			Me.m_targetDocument = targetDocument
			Me.m_nodeOrder = nodeOrder
			Me.m_nodeOrderStep = nodeOrderStep
		End Sub

		Protected Overrides Function CreateTargetDocument(ByVal sbi As SalesPurchaseBase.Documents.DocumentBase, ByVal targetDocumentBOGuid As String) As SalesPurchaseBase.Documents.DocumentBase
			' The source and the BO guid are ignored; every line goes into the document given to
			' the constructor.
			Return Me.m_targetDocument
		End Function

		''' <summary>
		''' Left empty so the conversion neither closes nor saves the existing target; whoever
		''' opened it stays responsible for that.
		''' </summary>
		Protected Overrides Sub CloseTargetBusinessObjectToDBScript(ByVal tbi As SalesPurchaseBase.Documents.DocumentBase, ByVal dbs As Database.DBScript)

		End Sub

		Protected Overrides Sub SaveTargetBusinessObjectToDBScript(ByVal tbi As SalesPurchaseBase.Documents.DocumentBase, ByVal dbs As Database.DBScript)

		End Sub

		Protected Overrides Sub OnItemCreated(ByVal tbi As SalesPurchaseBase.Documents.DocumentBase, ByVal sbi As SalesPurchaseBase.Documents.DocumentBase, ByVal sourceLine As BW2Browser.BusinessObjects.BusinessItem, ByVal targetLine As BW2Browser.BusinessObjects.BusinessItem)
			MyBase.OnItemCreated(tbi, sbi, sourceLine, targetLine)
			' Incremented before assignment, so with a start of 10 and a step of 1 the first three
			' copied lines get 11, 12 and 13.
			Me.m_nodeOrder += Me.m_nodeOrderStep
			targetLine.Properties("SalesDocumentItem_NodeOrder").Value = m_nodeOrder
		End Sub
	End Class


	''' <summary>
	''' Copy document information, relevant for Rental objects:
	''' <ul>
	''' <li>Customer and Rental Object </li>
	''' <li>Start and end date</li>
	''' </ul>
	''' </summary>
	Public Class SalesDocumentToRentalNoteConversion
		Inherits SalesDocumentConversion

		Private ReadOnly rentalObjectProductVariantId As Long
		Private ReadOnly rentalObjectId As Long
		Private ReadOnly startDate As Date
		Private ReadOnly endDate As Date

		''' <summary>
		''' Variants whose source lines are skipped during copying: the rental object's own variant
		''' and the registry's provision-fee product.
		''' </summary>
		Private ReadOnly generatedRentalNoteProductVariants As HashSet(Of Long)

		Public Sub New(ByVal Portal As Portal, ByVal aSourceDocumentBoGuid As String, ByVal rentalObjectId As Long, ByVal rentalObjectProductVariantId As Long, ByVal startDate As Date, ByVal endDate As Date)
			' The target is always a rental note, whatever target the caller would otherwise
			' choose.
			MyBase.New(Portal.Application, Portal, aSourceDocumentBoGuid, BusinessLogic.Constants.CustomerServices.Objects.RentalNote.Guid)
			Me.rentalObjectProductVariantId = rentalObjectProductVariantId
			Me.rentalObjectId = rentalObjectId
			Me.startDate = startDate
			Me.endDate = endDate
			Me.generatedRentalNoteProductVariants = New HashSet(Of Long)()
			Me.generatedRentalNoteProductVariants.Add(rentalObjectProductVariantId)
			Me.generatedRentalNoteProductVariants.Add(BusinessLogic.Constants.CustomerServices.Registry.RentalProvisionFeeProduct.ValueId)
		End Sub

		Protected Overrides Function CreateTargetDocument(ByVal sbi As SalesPurchaseBase.Documents.DocumentBase, ByVal targetDocumentBOGuid As String) As SalesPurchaseBase.Documents.DocumentBase
			Dim result As DocumentBase = CType(MyBase.CreateTargetDocument(sbi, targetDocumentBOGuid), DocumentBase)
			result.Properties.Item("RentalDocument_RentalObject_ID").Value = rentalObjectId
			result.Properties.Item("RentalDocument_DateStart").Value = startDate
			' The out and in dates start equal to the planned start and end dates.
			result.Properties.Item("RentalDocument_DateOut").Value = startDate
			result.Properties.Item("RentalDocument_DateEnd").Value = endDate
			result.Properties.Item("RentalDocument_DateIn").Value = endDate
			Return result
		End Function

		Protected Overrides Sub CopyDocumentItem(ByVal sbi As SalesPurchaseBase.Documents.DocumentBase, ByVal tbi As SalesPurchaseBase.Documents.DocumentBase, ByVal sourceLine As BW2Browser.BusinessObjects.BusinessItem, ByVal quantityCorrections As Dictionary(Of Long, Decimal), ByVal dbs As Database.DBScript)
			' Lines for the rental object's variant or the provision-fee product are dropped;
			' every other line goes through the normal copy with its quantity corrections.
			If Not generatedRentalNoteProductVariants.Contains(sourceLine.Properties("SalesDocumentItem_ProductVariant_ID").ValueAsInt64()) Then
				MyBase.CopyDocumentItem(sbi, tbi, sourceLine, quantityCorrections, dbs)
			End If
		End Sub

	End Class

End Namespace
