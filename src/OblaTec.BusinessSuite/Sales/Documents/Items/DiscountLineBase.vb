' Discount rows for sales documents. When the fixed discount or the tax code changes, the row
' zeroes and locks the percentage, then computes the net, display and tax amounts through an
' ITaxCalculator and converts them to the financial account's currency. A zero fixed discount
' unlocks the percentage and empties those amounts. On save, edits to existing delivery-note rows
' linked to an order or offer are refused while a registry setting is on. The group discount row
' also requires a parent row, rejects tax codes that differ from related rows, adds a database
' check against a second group discount under the same parent, and refreshes document totals.
Imports System.Collections
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Global
Imports Nortavex
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents.Items
Imports Nortavex.Business
Imports Nortavex.Business.Taxes

Namespace Sales.Documents.Items
	Public MustInherit Class DiscountLineBase
		Inherits DocumentItemBase

		Protected Sub New()
		End Sub

		Protected Overrides Sub OnCreate()
			MyBase.OnCreate()

			' The percentage is locked whenever a fixed discount above zero is already stored,
			' matching the rule applied in OnPropertyChanged.
			Properties("SalesDocumentItem_DiscountPercent").ReadOnly = CDec(Properties("SalesDocumentItem_Discount").Value) > 0
		End Sub
		Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
			' Only existing rows (ID not zero) of delivery notes are checked; new rows and other
			' document types go straight to the base save.
			If Not Cancel AndAlso ID <> 0 AndAlso TypeOf Parent Is DeliveryNote Then
				If Properties("SalesDocumentItem_Discount").HasChanged OrElse Properties("SalesDocumentItem_DiscountPercent").HasChanged OrElse Properties("SalesDocumentItem_Taxcode_ID").HasChanged OrElse Properties("SalesDocumentItem_FinancialAccount_ID").HasChanged Then
					' When this registry setting is off, changed discount or accounting fields are
					' accepted even on rows linked to an order or offer.
					If Nortavex.Business.Constants.Sales.Registry.DeliveryNoteWithDependenciesRestrictionsSetting.Value Then
						If Not Properties("SalesDocumentItem_SourceOrder_SalesDocumentItem_ID").Value Is Nothing OrElse _
							Not Properties("SalesDocumentItem_SourceOffer_SalesDocumentItem_ID").Value Is Nothing Then
							Throw New BW2CancelledException("DeliveryNoteWithDependenciesRestrictions")
						End If
					End If
				End If
			End If

			MyBase.OnBeforeSave(Cancel)
		End Sub
		Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
			MyBase.OnPropertyChanged(sender, OldValue)

			Select Case sender.Name
				Case "SalesDocumentItem_Discount", "SalesDocumentItem_Taxcode_ID"
					' Qui non serve prendere il valore nel terpTaxcodesView2, poiché l'importo dello sconto
					' al dettaglio, se il suo codice IVA è pieno, può essere immesso inclusivo del'imposta.
					Dim discount As Decimal
					' Fixed amount and percentage are mutually exclusive: a nonzero amount zeroes
					' and locks the percentage.
					If CDec(Properties("SalesDocumentItem_Discount").Value) <> 0 Then
						Properties("SalesDocumentItem_DiscountPercent").Value = 0
						Properties("SalesDocumentItem_DiscountPercent").ReadOnly = True

						' The discount is stored negated so it lowers the document; a Discount of
						' 10 yields amounts of -10.
						discount = -CDec(Properties("SalesDocumentItem_Discount").Value)
						' The rounded discount is not calculated here - it will be calculated
						' when rows get merged.

						Dim calculator As ITaxCalculator = ContainerFactory.GetItem(Of ITaxCalculator)()
						Dim taxCodeID As Long = Properties("SalesDocumentItem_Taxcode_ID").ValueAsInt64
						Dim amountTax As Decimal
						' For inclusive codes the entered value is gross: if GetTaxGross returns
						' -22 for -122, Amount becomes the net -100 while the display keeps -122.
						If calculator.IsInclusive(taxCodeID) Then
							amountTax = calculator.GetTaxGross(taxCodeID, discount)

							Properties("SalesDocumentItem_Amount").Value = discount - amountTax
							Properties("SalesDocumentItem_AmountDisplay").ManagedValue = discount
							Properties("SalesDocumentItem_AmountTax").ManagedValue = amountTax
						Else
							' For exclusive codes the entered value is already net, so Amount and
							' display equal it and tax is computed on top.
							amountTax = calculator.GetTaxNet(taxCodeID, discount)

							Properties("SalesDocumentItem_Amount").ManagedValue = discount
							Properties("SalesDocumentItem_AmountDisplay").ManagedValue = discount
							Properties("SalesDocumentItem_AmountTax").ManagedValue = amountTax
						End If
					Else
						' Clearing the fixed discount frees the percentage and empties all three
						' amounts.
						Properties("SalesDocumentItem_DiscountPercent").ReadOnly = False

						Properties("SalesDocumentItem_Amount").ManagedValue = Nothing
						Properties("SalesDocumentItem_AmountDisplay").ManagedValue = Nothing
						Properties("SalesDocumentItem_AmountTax").ManagedValue = Nothing
					End If

					' Currency amounts are converted only when no percentage applies; see
					' UpdateCurrencyAmounts for the reason.
					If CDec(Properties("SalesDocumentItem_DiscountPercent").Value) = 0 Then
						UpdateCurrencyAmount(Properties("SalesDocumentItem_Amount"))
						UpdateCurrencyAmount(Properties("SalesDocumentItem_AmountTax"))
					End If

				Case "SalesDocumentItem_FAC_Currency_ID"
					UpdateCurrencyAmounts()

				Case "SalesDocumentItem_FinancialAccount_ID"
					' The row's FAC currency follows the chosen financial account's currency, read
					' from the portal cache.
					Dim financialAccountCurrencyID As Long = Portal.Cache.GetItemID(CLng(sender.Value), "[{FinancialAccount_Currency_ID}]")
					Properties(Prefix + "DocumentItem_FAC_Currency_ID").ManagedValue = financialAccountCurrencyID
			End Select

			' Runs after the first Select, so the description is built from a percentage already
			' reset there.
			Select Case sender.Name
				Case "SalesDocumentItem_Discount", "SalesDocumentItem_DiscountPercent", "SalesDocumentItem2_Item01_Item_ID"
					UpdateDescription()
			End Select
		End Sub
		''' <summary>
		''' Looks up the owning document and, unless DeleteInfo reports that document as being
		''' deleted too, appends a totals refresh to the deletion's additional script; the base
		''' class handler runs afterwards.
		''' </summary>
		Public Shared Sub OnDeleteItem(ItemID As Long, BOI As Infos.BusinessObjectInfo, DeleteInfo As DeleteInfo)
			Dim table As Tools.Table = DeleteInfo.Portal.GetTable("SELECT SalesDocumentItem_SalesDocument_ID FROM terpSalesDocumentsItems WHERE SalesDocumentItem_ID = " & ItemID)
			If Not table Is Nothing AndAlso table.RowCount > 0 Then
				If Not DeleteInfo.IsDeleting(CLng(table.GetValue(0, "SalesDocumentItem_SalesDocument_ID"))) Then _
					DocumentBase.RefreshAmounts(DeleteInfo.AdditionalDBScript, "Sales", CStr(table.GetValue(0, "SalesDocumentItem_SalesDocument_ID")))
			End If

			Tools.ReflectionInfo.InvokeBaseClass()
		End Sub

		Public Overrides Sub UpdateCurrencyAmounts()
			' A currency ID of zero skips the rate lookup and leaves the stored rate untouched.
			Dim currencyId As Long = Properties("SalesDocumentItem_FAC_Currency_ID").Value
			If currencyId Then
				Dim currencyRate As Decimal
				' The rate comes, in order, from the base currency (1) or from the parent
				' document's own, CC or FAC currency with its stored rate; only an unmatched
				' currency triggers a lookup by the document's company and date.
				If currencyId = CurrencyCalculatorFactory.Instance.BaseCurrency.Id Then
					currencyRate = 1
				ElseIf currencyId = CLng(GetParentPropertyValue("SalesDocument_Currency_ID")) Then
					currencyRate = GetParentPropertyValue("SalesDocument_CurrencyRate")
				ElseIf currencyId = CLng(GetParentPropertyValue("SalesDocument_CC_Currency_ID")) Then
					currencyRate = GetParentPropertyValue("SalesDocument_CC_CurrencyRate")
				ElseIf currencyId = CLng(GetParentPropertyValue("SalesDocument_FAC_Currency_ID")) Then
					currencyRate = GetParentPropertyValue("SalesDocument_FAC_CurrencyRate")
				Else
					' Calculate the exchange rate as of the date
					currencyRate = CurrencyCalculatorFactory.Instance.GetExchangeRate(currencyId, GetParentPropertyValue("SalesDocument_Company_ID"), GetParentPropertyValue("SalesDocument_Date"))
				End If

				Properties("SalesDocumentItem_FAC_CurrencyRate").ManagedValue = currencyRate
			End If

			If CDec(Properties("SalesDocumentItem_DiscountPercent").Value) = 0 Then
				' Only update amounts expressed in different currencies if discount by percentage is not set.
				' If the user changes the value of SalesDocumentItem_Discount in an existing row that is
				' processing DiscountPercent, this code tries to change both Amounts and DiscountPercent
				' and fails (on UpdateCurrencyAmount(.Properties("SalesDocumentItem_DiscountPercent"))).
				UpdateCurrencyAmount(Properties("SalesDocumentItem_Amount"))
				UpdateCurrencyAmount(Properties("SalesDocumentItem_AmountTax"))
			End If
		End Sub
		Protected Overridable Sub UpdateDescription()
			' The name is overwritten only if empty or wrapped in "--" markers, so "-- Discount
			' 5.00% --" is regenerated while typed text such as "Special deal" is kept.
			Dim currentDescription As String = CStr(Properties("SalesDocumentItem_Name").Value)

			' Try to update the description if it is empty or it just contains an automatically generated description
			If String.IsNullOrEmpty(currentDescription) OrElse _
				(currentDescription.StartsWith("--") AndAlso currentDescription.EndsWith("--")) Then
				Dim newDescription As String = "-- " & AutogeneratedDescription & " --"
				Properties("SalesDocumentItem_Name").Value = newDescription
			End If
		End Sub

		''' <summary>
		''' Subclasses supply the text placed between the "--" markers.
		''' </summary>
		Protected MustOverride ReadOnly Property AutogeneratedDescription As String
	End Class

	Public Class LineGroupDiscount
		Inherits DiscountLineBase
		Public Const BusinessObjectGuid As String = "d4dff730-df13-4574-a6c3-d61c80693d06"

		Public Sub New()
		End Sub
		Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
			' A group discount must sit under a parent row; without one the save is cancelled.
			If Properties("SalesDocumentItem_Parent_SalesDocumentItem_ID").Value Is Nothing Then _
				Throw New BW2CancelledException("GroupDiscountLineOutsideAGroup")

			' A ResolveID parent has no database row yet, so the tax-code check runs only for
			' parents with a real ID.
			If Not TypeOf Properties("SalesDocumentItem_Parent_SalesDocumentItem_ID").Value Is ResolveID Then
				' È stato selezionato nel gruppo un dettaglio, e non un gruppo
				Dim search As String = Portal.GetSQLValue("SELECT SalesDocumentItem_NodeNumber FROM terpSalesDocumentsItems WHERE SalesDocumentItem_ID = " & CLng(Properties("SalesDocumentItem_Parent_SalesDocumentItem_ID").Value))
				' The parent's node number plus "." is the prefix shared by all its descendants.
				search += "."

				' Verifica che i dettagli figli non appartengano ad una riga di sconto con un diverso codice IVA.
				Dim sql As String
				sql = "SELECT COUNT(1) FROM terpSalesDocumentsItems"
				sql += " JOIN terpSalesDocumentsItems2 ON SalesDocumentItem_ID = SalesDocumentItem2_ID"
				sql += " WHERE SalesDocumentItem_SalesDocument_ID = " & CLng(Properties("SalesDocumentItem_SalesDocument_ID").Value)
				sql += " AND SalesDocumentItem_ID <> " & ID
				' Counts other rows of the same document whose tax code differs from this row's.
				sql += " AND SalesDocumentItem_Taxcode_ID <> " & CLng(Properties("SalesDocumentItem_TaxCode_ID").Value)

				sql += " AND ("

				' First alternative: any descendant of the parent, matched by node-number prefix.
				sql += " SalesDocumentItem_NodeNumber LIKE '" & search.Replace("'", "''") & "%'"
				Dim arg As Boolean = False
				' Each pass drops two characters and matches rows of this row's business object
				' type one level up via a single-character wildcard; parent "1.2.3" gives search
				' "1.2.3.", then patterns '1.2._' and '1._', stopping once three characters or
				' fewer remain.
				While search.Length > 3
					search = search.Substring(0, search.Length - 2)

					' The first ancestor pattern opens a group restricted to this business object
					' type; later patterns join it with OR, and the group is closed only if it was
					' opened.
					If Not arg Then
						sql += " OR"

						sql += " (SalesDocumentItem_BOID = " & CLng(Properties("SalesDocumentItem_BOID").Value) & " AND ("
					Else
						sql += " OR "
					End If

					sql += "SalesDocumentItem_NodeNumber LIKE '" & search.Replace("'", "''") & "_'"
					arg = True
				End While
				If arg Then _
					sql += " ))"

				sql += " OR "

				' Last alternative: rows of the business object identified by this GUID that have
				' no item assigned.
				sql += " (SalesDocumentItem_BOID = " & Portal.GetItemIDbyGUID("02828481-72fe-4fc4-b90c-e6c9b03adcac") & " AND (SalesDocumentItem2_Item01_Item_ID IS NULL OR SalesDocumentItem2_Item01_Item_ID = 0))"

				sql += " )"

				' Any match cancels the save with BadDiscountLineTaxCode.
				If CInt(Portal.GetSQLValue(sql)) > 0 Then _
					Throw New BW2CancelledException("BadDiscountLineTaxCode")
			End If

			MyBase.OnBeforeSave(Cancel)
		End Sub
		Protected Overrides Sub OnSaveInternal(dbs As DBScript, propertyResolver As Hashtable)
			MyBase.OnSaveInternal(dbs, propertyResolver)

			' The check below sits between a named mark and an empty one, tying it to the
			' MultipleGroupDiscountLinesInAGroup key.
			dbs.AddMark("MultipleGroupDiscountLinesInAGroup")
			Dim sql As String
			sql = "SELECT SalesDocumentItem_ID FROM terpSalesDocumentsItems"
			sql += " WHERE SalesDocumentItem_Parent_SalesDocumentItem_ID = "
			' Parent and own ID may still be unsaved, so ResolveID values are written as resolver
			' strings for the script to resolve.
			If TypeOf Properties("SalesDocumentItem_Parent_SalesDocumentItem_ID").Value Is ResolveID Then
				sql += DirectCast(Properties("SalesDocumentItem_Parent_SalesDocumentItem_ID").Value, ResolveID).ToResolverString()
			Else
				sql += Properties("SalesDocumentItem_Parent_SalesDocumentItem_ID").Value.ToString()
			End If
			sql += " AND SalesDocumentItem_ID <> " & IIf(ID <> 0, ID, ResolveID.FromGuid(dbs, GUID)).ToString
			sql += " AND SalesDocumentItem_BOID = " & Portal.GetItemIDbyGUID(BusinessObjectGuid)
			' The Empty check requires that no other group discount row exists under the same
			' parent.
			dbs.AddCheck(CheckType.Empty, sql)
			dbs.AddMark("")

			' Refresh the amounts
			If Not DoNotRefreshTotals Then
				' Totals are refreshed only when a field affecting amounts changed and
				' DoNotRefreshTotals is clear.
				If Properties("SalesDocumentItem_Discount").HasChanged OrElse _
						Properties("SalesDocumentItem_DiscountPercent").HasChanged OrElse _
						Properties("SalesDocumentItem_FinancialAccount_ID").HasChanged OrElse _
						Properties("SalesDocumentItem_Taxcode_ID").HasChanged Then
					Dim saleDocumentID As String
					Dim value As Object = Properties("SalesDocumentItem_SalesDocument_ID").Value
					If TypeOf value Is ResolveID Then
						saleDocumentID = DirectCast(value, ResolveID).ResolverString(dbs)
					Else
						saleDocumentID = CStr(value)
					End If

					DocumentBase.RefreshAmounts(dbs, "Sales", saleDocumentID)
				End If
			End If
		End Sub
		Protected Overrides ReadOnly Property AutogeneratedDescription As String
			Get
				Dim defaultText As String = GetCaptionByKey("GroupDiscountLineName")

				' A percentage of 5 appends " 5.00%" to the caption; without a percentage the
				' FixedAmount caption is appended directly.
				If CDec(Properties("SalesDocumentItem_DiscountPercent").Value) > 0 Then
					defaultText += String.Format(" {0:f2}%", CDec(Properties("SalesDocumentItem_DiscountPercent").Value))
				Else
					defaultText += GetCaptionByKey("FixedAmount")
				End If

				Return defaultText
			End Get
		End Property
	End Class
End Namespace
