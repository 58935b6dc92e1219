' Copies sales document items chosen in a search-result tree grid into the parent document as new
' items under a drop target. OnCreate registers three runtime properties: the drop target item ID,
' a starting node order and an order step. SaveDocumentItems reads these properties to place the
' copies and then advances the starting order. The selected IDs drive one query. Each returned row
' becomes a new item created through the parent document, and all saves are queued into one DB
' script run inside a transaction.
#Region "Imports"

Imports System

Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Database

Imports Application = OblaTec.BW2Browser.BW2Client.Application
Imports Control = OblaTec.BW2Browser.Controls.Control

#End Region

Namespace Sales.Documents

	Public Class AddDocumentItems

	#Region "Constructors"
	
		Inherits SalesPurchaseBase.Documents.AddDocumentItems_Base

		#Region "OnCreate"

		Protected Overrides Sub OnCreate()
			MyBase.OnCreate()
			' The drop target ID defaults to 0 and is written unchanged into each copy's parent
			' item ID.
			MyBase.Properties.Add("Runtime_DropTarget_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
			MyBase.Properties.Add("Runtime_DropTarget_NodeOrder", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0).Value = 0
			' A step of 0.001 spaces consecutive copies finely, so many items fit between whole
			' node order values.
			MyBase.Properties.Add("Runtime_DropTarget_NodeOrderStep", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0).Value = 0.001
		End Sub

		#End Region

	#End Region

	#Region "overrides"

		Protected Overrides Sub SaveDocumentItems()
			Dim ids() As Long = Nothing
			' GetSelectedIDs returns the IDs selected in the grid inside FormHost1. An empty
			' selection ends the save with nothing written.
			Dim iIDs() As Long = CType(CType(Me.Host.Control("FormHost1"), BW2Browser.Forms.FormHost).Control("TreeGridSearchResult"), BW2Browser.Controls.TreeGrid).GetSelectedIDs(ids)

			' ' We want to create a copy of the records in the selected Merge-docs and append them to the target doc
			If iIDs.Length = 0 Then
				Exit Sub
			End If
			
			Dim targetSalesDocumentId As Long = FindParentPropertyValue("SalesDocument_ID")
			' The joined IDs, for example 12,15,20, form the IN list of the query below. If none
			' of those rows exist, the table is empty and the save exits early.
			Dim sIDValues As String = TextConverter.Join(iIDs, ",")
		
			Dim t As Table = Me.GetTable("SELECT * FROM terpSalesDocumentsItems WHERE SalesDocumentItem_ID IN (" + sIDValues + ")")
			
			If t.RowCount = 0 Then
				Exit Sub
			End If
			
			Try
				Using DBS As DBScript = Portal.CreateDBScript
					DBS.AddBeginTransaction()
					' Each item save is only queued into the script. Nothing is sent until Execute
					' runs the queued saves together inside the transaction begun above.
					DBS.AddCommitAllTransactionsOnExecute()
					Dim orderValue As Decimal = CDec(MyBase.Properties("Runtime_DropTarget_NodeOrder").Value)
					Dim orderStep As Decimal = CDec(MyBase.Properties("Runtime_DropTarget_NodeOrderStep").Value)
					For index As Integer = 0 To t.RowCount - 1
						With CType(Me.Parent, DocumentBase).CreateDocumentItem()
							.Properties("SalesDocumentItem_ExplicitPrizing").ManagedValue = t.GetValue(index, "SalesDocumentItem_ExplicitPrizing")
							.Properties("SalesDocumentItem_Product_ID").ManagedValue = t.GetValue(index, "SalesDocumentItem_Product_ID")
							.Properties("SalesDocumentItem_ProductVariant_ID").ManagedValue = t.GetValue(index, "SalesDocumentItem_ProductVariant_ID")
							.Properties("SalesDocumentItem_PrizeDimension").ManagedValue = t.GetValue(index, "SalesDocumentItem_PrizeDimension")
							.Properties("SalesDocumentItem_Quantity").ManagedValue = t.GetValue(index, "SalesDocumentItem_Quantity")
							.Properties("SalesDocumentItem_Unit_ID").ManagedValue = t.GetValue(index, "SalesDocumentItem_Unit_ID")
							.Properties("SalesDocumentItem_Prize").ManagedValue = t.GetValue(index, "SalesDocumentItem_Prize")
							.Properties("SalesDocumentItem_DiscountPercent").ManagedValue = t.GetValue(index, "SalesDocumentItem_DiscountPercent")
							.Properties("SalesDocumentItem_Taxcode_ID").ManagedValue = t.GetValue(index, "SalesDocumentItem_Taxcode_ID")
							.Properties("SalesDocumentItem_FinancialAccount_ID").ManagedValue = t.GetValue(index, "SalesDocumentItem_FinancialAccount_ID")
							.Properties("SalesDocumentItem_Description").ManagedValue = t.GetValue(index, "SalesDocumentItem_Description")
							.Properties("SalesDocumentItem_Name").ManagedValue = t.GetValue(index, "SalesDocumentItem_Name")
							.Properties("SalesDocumentItem_Name2").ManagedValue = t.GetValue(index, "SalesDocumentItem_Name2")
							' Copies follow the drop target in query-row order. With an order of 5
							' and a step of 0.001, three rows get 5.001, 5.002 and 5.003.
							.Properties("SalesDocumentItem_NodeOrder").ManagedValue = (orderValue + ((index + 1) * orderStep))
							.Properties("SalesDocumentItem_Parent_SalesDocumentItem_ID").ManagedValue = MyBase.Properties("Runtime_DropTarget_ID").Value
							.Properties("SalesDocumentItem_Flag_Dimension_ID").ManagedValue = t.GetValue(index, "SalesDocumentItem_Flag_Dimension_ID")
							.Properties("SalesDocumentItem_Priority_Dimension_ID").ManagedValue = t.GetValue(index, "SalesDocumentItem_Priority_Dimension_ID")
							
							' The save is added to DBS rather than run here.
							.SaveAndCloseToDBScript(DBS, False)
						End With
					Next
					DBS.Execute()

					' Stores the last order assigned, 5.003 in the example above, so the next
					' batch dropped here continues after it. This is reached only if Execute did
					' not throw.
					MyBase.Properties("Runtime_DropTarget_NodeOrder").Value = (orderValue + ((t.RowCount - (1 - 1)) * orderStep))
				End Using
			
			Catch ex As System.Exception
				' Any failure is traced and shown to the user instead of propagating, and the
				' stored node order keeps its earlier value.
				Portal.Trace.Log(ex, Me)
				MsgBox(ex.Message, "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
			End Try
		End Sub

		#End Region

	End Class	

End Namespace
