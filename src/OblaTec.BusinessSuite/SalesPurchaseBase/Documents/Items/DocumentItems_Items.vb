' Shared behaviour for sales and purchase document lines. The base class picks the Sales or
' Purchase prefix when the item is created and builds every property, table and SQL name from that
' prefix, so one code path serves both document kinds. The item follows its parent document
' through events to take over its read-only state and to drop the reference when either side
' closes. Document values come from the loaded parent or from one joined query. Before saving,
' sales lines are checked against their parent-line hierarchy; during the save, a totals refresh,
' an update event and, with several companies, cross-company checks are queued on the DBScript
' before the base save runs.
Option Explicit On

Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Data
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Global.Constants
Imports OblaTec.BW2Global.GlobalTypes
Imports Nortavex.Controls
Imports Nortavex.Controls.TextEditor.TextEditorCommands

Namespace SalesPurchaseBase.Documents.Items

#Region "SumBase"
	Public MustInherit Class SumBase
		Inherits DocumentItemBase

	End Class

#End Region 'SumBase

#Region "TextBase"
	''' <summary>
	''' Text lines keep the short name in step with the rich description, so the name never has to
	''' be typed separately.
	''' </summary>
	Public MustInherit Class TextBase
		Inherits DocumentItemBase

		''' <summary>
		''' Validates the length of name bast on the terpDocumentItems based class name
		''' </summary>
		''' <param name="sender">The sender.</param>
		''' <param name="OldValue">The old value.</param>
		''' <remarks></remarks>
		Protected Overrides Sub OnPropertyChanged(ByVal sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, ByVal OldValue As Object)
			MyBase.OnPropertyChanged(sender, OldValue)
			' Only description edits matter here; the name is written through ManagedValue, which
			' keeps this handler from running again for the name.
			If sender.Name = Prefix & "DocumentItem_Description" Then
				Static w As Char() = {ControlChars.Cr,
									  ControlChars.Lf,
									  " "c,
									  Chr(8)}

				Dim s As String = CStr(sender.Value)
				s = OblaTec.BW2Browser.TextConverter.ToText(s)
				' The text is cut to the name's MaxLength before trimming. With a maximum of 5,
				' the plain text "  Hello" becomes "  Hel" and then "Hel", so the stored name can
				' be shorter than the limit.
				If s.Length > (Properties(Prefix & "DocumentItem_Name").MaxLength) Then s = Left(s, Properties(Prefix & "DocumentItem_Name").MaxLength)
				s = s.TrimStart(w)
				s = s.TrimEnd(w)
				Properties(Prefix & "DocumentItem_Name").ManagedValue = s
			End If
		End Sub
	End Class

#End Region 'TextBase

	''' <summary>
	''' Common base for sales and purchase items; derived classes rely on Prefix, which is only set
	''' once OnCreate has run.
	''' </summary>
	<System.ComponentModel.Description("Base class Sales- and Purchase document item.")>
	Public MustInherit Class DocumentItemBase
		Inherits BusinessSuiteBase

		''' <summary> Parent document </summary>
		Private WithEvents m_Parent As OblaTec.BW2Browser.BusinessObjects.BusinessItem
		''' <summary>
		''' Either "Sales" or "Purchase", chosen in OnCreate; every property, table and column name
		''' below is built by prepending it.
		''' </summary>
		Private m_Prefix As String
		Private m_DoNotRefreshTotals As Boolean = False

		Protected Account_Taxcode_ID As Long
		Protected Account_Currency_ID As Long

		Private m_ChildDocumentItems As Table

		Protected Sub New()
			MyBase.New
		End Sub

		''' <summary>
		''' Returns Nothing when the parent is not a DocumentBase or has already been closed, so
		''' callers such as OnLayout must check for Nothing before using it.
		''' </summary>
		Protected ReadOnly Property Document As DocumentBase
			Get
				Dim d As DocumentBase = TryCast(Me.Parent, DocumentBase)
				If (Not (d Is Nothing)) AndAlso (Not d.IsClosed) Then
					Return d
				End If

				Return Nothing
			End Get
		End Property

		Public ReadOnly Property Prefix() As String
			Get
				Return m_Prefix
			End Get
		End Property

		Protected ReadOnly Property IsSalesPrefix() As Boolean
			Get
				Return String.Equals(m_Prefix, "Sales", StringComparison.InvariantCultureIgnoreCase)
			End Get
		End Property

		''' <summary>
		''' When True, OnSaveInternal queues neither the amount refresh nor the update server event,
		''' letting a caller save many lines and refresh once.
		''' </summary>
		Public Property DoNotRefreshTotals As Boolean
			Get
				Return m_DoNotRefreshTotals
			End Get
			Set(value As Boolean)
				m_DoNotRefreshTotals = value
			End Set
		End Property

		<System.ComponentModel.Description("Gibt einen bestimmten Wert vom Dokument zurück.")>
		Public Overridable Function GetParentPropertyValue(ByVal name As String) As Object
			If (Not (Parent Is Nothing)) AndAlso (Parent.Properties.Exists(name)) Then
				Return Parent.Properties(name).Value
			End If

			' Cache our document properties because it is the same for every item
			Static pprops As IDictionary(Of String, Object)

			Dim docid As Object = Properties(Prefix & "DocumentItem_" & Prefix & "Document_ID").Value
			' An unsaved document, whose ID is still a ResolveID placeholder, cannot be queried,
			' so Nothing is returned.
			If docid Is Nothing OrElse TypeOf docid Is ResolveID Then
				Return Nothing
			End If

			If pprops Is Nothing Then
				pprops = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
				Dim dt As Table =
					Portal.GetTable(
						"SELECT * FROM terp" & Prefix & "Documents INNER JOIN terp" & Prefix & "Documents2 ON " & Prefix &
						"Document_ID=" & Prefix & "Document2_ID WHERE " & Prefix & "Document_ID = " & CLng(docid))
				For c As Integer = 0 To dt.Columns.Count - 1
					pprops(dt.Columns.Column(c).Name) = dt.GetValue(0, c)
				Next
			End If

			Dim value As Object = Nothing
			pprops.TryGetValue(name, value)
			Return value
		End Function

		Protected Overrides Sub OnCreate()
			' The prefix must be known before the base OnCreate and SetReadOnly run, because both
			' read prefixed property names.
			If Properties.Exists("SalesDocumentItem_ID") Then
				m_Prefix = "Sales"
			Else
				m_Prefix = "Purchase"
			End If
			MyBase.OnCreate()
			SetReadOnly()
			m_Parent = Parent
		End Sub

		Protected Overrides Sub OnLayout()
			MyBase.OnLayout()

			' Only a new item (ID 0) whose NodeOrder is still 0 is placed. The tree grid, if the
			' parent form shows one, positions it; otherwise it is appended after the highest
			' stored NodeOrder of the document, e.g. a maximum of 3 gives 4.
			If Me.Properties.Exists(m_Prefix & "DocumentItem_NodeOrder") AndAlso
				CDbl(Properties(m_Prefix & "DocumentItem_NodeOrder").Value) = 0 AndAlso ID = 0& And Parent IsNot Nothing Then

				Dim added As Boolean = False
				If Me.Parent.Host IsNot Nothing Then
					Dim tg As TreeGrid = CType(Me.Parent.Host.Control(If(IsSalesPrefix, "TGSalesDocumentItems", "TGPositions")), TreeGrid)
					If tg IsNot Nothing Then
						tg.RefreshData()
						tg.AddToHierarchy(Me)
						added = True
					End If
				End If
				If added = False Then
					Properties(m_Prefix & "DocumentItem_NodeOrder").Value = CDbl(GetSQLValue(
						String.Concat(
							"SELECT MAX(", m_Prefix, "DocumentItem_NodeOrder) ",
							"FROM terp", m_Prefix, "DocumentsItems WHERE ", m_Prefix, "DocumentItem_", m_Prefix, "Document_ID=",
							CLng(Properties(m_Prefix & "DocumentItem_" & m_Prefix & "Document_ID").Value)))) + 1
				End If

			End If

			' Rebinds the F4 "insertTextBlock" command to the document's language so inserted text
			' blocks match it. Failures are only logged and do not stop the layout.
			Try
				Dim ed As Control = Properties(m_Prefix & "DocumentItem_Description").FindControl
				If ed IsNot Nothing Then
					If TypeOf ed Is TextEditorControl Then
						If Me.Document IsNot Nothing Then
							Dim textEditorControl As TextEditorControl = CType(ed, TextEditorControl)
							textEditorControl.RemoveCommand("insertTextBlock")
							textEditorControl.AddCommand(New TextEditorInsertTextBlockCommand(textEditorControl, "insertTextBlock", "InsertTextBlock", "", "autotext", System.Windows.Forms.Keys.F4, System.Windows.Forms.Keys.None, Document.LanguageNumber))
						End If
					End If
				End If
			Catch ex As Exception
				Portal.Trace.Log(ex, "Failed to change the insert text block command language", Me)
			End Try
		End Sub

		Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
			MyBase.OnBeforeSave(Cancel)

			' The hierarchy checks apply to sales lines only, and only when both the parent line
			' and the document are saved IDs rather than ResolveID placeholders.
			If Me.IsSalesPrefix Then
				If Not (TypeOf Me.Properties("SalesDocumentItem_Parent_SalesDocumentItem_ID").Value Is ResolveID OrElse
					TypeOf Me.Properties("SalesDocumentItem_SalesDocument_ID").Value Is ResolveID) Then

					Dim parentLineId As Long = CLng(Me.Properties("SalesDocumentItem_Parent_SalesDocumentItem_ID").Value)
					If parentLineId <> 0 Then
						Dim documentId As Long = CLng(Me.Properties("SalesDocumentItem_SalesDocument_ID").Value)

						' The recursive query starts at the parent line, limited to this document,
						' and climbs to each ancestor. Row 0 is the direct parent and the only row
						' with its real IncludeInSum; ancestor rows carry NULL there.
						Dim parentLineQuery As String = "WITH lines AS ("
						parentLineQuery += " SELECT"
						parentLineQuery += "  SalesDocumentItem_ID, SalesDocumentItem_BOID, SalesDocumentItem_Parent_SalesDocumentItem_ID, SalesDocumentItem_IncludeInSum"
						parentLineQuery += " FROM terpSalesDocumentsItems"
						parentLineQuery += " WHERE SalesDocumentItem_ID = " & parentLineId & " AND SalesDocumentItem_SalesDocument_ID = " & documentId
						parentLineQuery += " UNION ALL"
						parentLineQuery += " SELECT"
						parentLineQuery += "  t2.SalesDocumentItem_ID, t2.SalesDocumentItem_BOID, t2.SalesDocumentItem_Parent_SalesDocumentItem_ID, NULL AS SalesDocumentItem_IncludeInSum"
						parentLineQuery += " FROM lines"
						parentLineQuery += " JOIN terpSalesDocumentsItems AS t2 ON t2.SalesDocumentItem_ID = lines.SalesDocumentItem_Parent_SalesDocumentItem_ID"
						parentLineQuery += ") SELECT * FROM lines"

						Dim table As Table = Portal.GetTableNoCacheUpdate(parentLineQuery)
						If table.RowCount = 0 Then
							Throw New BW2CancelledException("Parent line is not found by id " & parentLineId & " in the context of a given document")
						End If

						For i As Integer = 0 To table.RowCount - 1
							Dim id As Long = CLng(table.GetValue(i, "SalesDocumentItem_ID"))
							Dim boId As Long = CLng(table.GetValue(i, "SalesDocumentItem_BOID"))

							If id = Me.ID Then
								Portal.Trace.Log("Setting parent id to " & parentLineId & " for line " & Me.ID & " would introduce a circular dependency at depth " & i, Me)
								Throw New BW2CancelledException("DocumentLineCircularDependency")
							ElseIf boId <> Portal.GetItemIDbyGUID("cca7a878-b47d-4e41-a2e5-b859a1147deb") Then
								Portal.Trace.Log("Parent line should be a subtotal. Parent id to " & parentLineId & " for line " & Me.ID, Me)
								Throw New BW2CancelledException("DocumentLineParentShouldBeSubtotal")
							End If
						Next

						' A line inside a parent excluded from the sum cannot be included. An
						' existing line is rejected, while a new line is silently switched to
						' excluded.
						If Not CBool(table.GetValue(0, "SalesDocumentItem_IncludeInSum")) AndAlso CBool(Me.Properties("SalesDocumentItem_IncludeInSum").Value) Then
							If Me.ID <> 0 Then
								Portal.Trace.Log("A line cannot be marked included in sum of the document if it's parent is not included: " & parentLineId, Me)
								Throw New BW2CancelledException("IncludeInSumModifiedInHierarchy")
							Else
								Me.Properties("SalesDocumentItem_IncludeInSum").Value = False
							End If
						End If
					End If
				End If
			End If
		End Sub

		Protected Overrides Sub OnSaveInternal(ByVal dbs As DBScript, ByVal propertyResolver As System.Collections.Hashtable)
			Dim sParentDocID As String
			' While the parent document is unsaved, its ID is a ResolveID that is turned into a
			' resolver string, so the queued statements can refer to the ID assigned within the
			' same script.
			Dim parentDocID As Object = Properties(Prefix & "DocumentItem_" & Prefix & "Document_ID").Value
			If TypeOf (parentDocID) Is ResolveID Then
				sParentDocID = CType(parentDocID, ResolveID).ResolverString(dbs)
			Else
				sParentDocID = CStr(parentDocID)
			End If

			If (Not DoNotRefreshTotals) AndAlso (Not SuppressSubRequests) Then
				Dim needRefresh As Boolean = False
				' Totals are only refreshed when the amounts or the weight changed, or, for sales,
				' when inclusion in the sum changed. The update event is posted on every save that
				' is not suppressed.
				If Properties(m_Prefix & "DocumentItem_Amount").HasChanged OrElse
					Properties(m_Prefix & "DocumentItem_AmountTax").HasChanged OrElse
					Properties(m_Prefix & "DocumentItem_Weight").HasChanged Then
					needRefresh = True
				ElseIf IsSalesPrefix AndAlso Properties(m_Prefix & "DocumentItem_IncludeInSum").HasChanged Then
					needRefresh = True
				End If

				If needRefresh Then
					DocumentBase.RefreshAmounts(dbs, m_Prefix, sParentDocID)
				End If

				Portal.PostServerEvent(dbs, ServerEventEnum.UpdateEvent, sParentDocID, "")
			End If

			' When in multicompany environment, ensure that no cross-company item are attached to the parent document
			If Portal.Cache.GetCachedIDs("73282322-ad0b-4ad0-a08c-4af49deee133").Count > 1 Then
				Dim parentDocCompany As String = Nothing
				' parentDocCompany becomes either a literal company ID from the loaded parent or a
				' SQL subquery reading it from the document row, so both forms can be spliced into
				' the queries below.
				If (Parent IsNot Nothing AndAlso Not Parent.IsClosed AndAlso Parent.Properties.Exists(m_Prefix & "Document_Company_ID")) Then
					parentDocCompany = CLng(Parent.Properties(m_Prefix & "Document_Company_ID").Value) & ""
				Else
					parentDocCompany = "(SELECT " & m_Prefix & "Document_Company_ID FROM terp" & m_Prefix & "Documents WHERE " & m_Prefix & "Document_ID = "
					If TypeOf Properties(m_Prefix & "DocumentItem_" & m_Prefix & "Document_ID").Value Is ResolveID Then
						parentDocCompany &= CType(Properties(m_Prefix & "DocumentItem_" & m_Prefix & "Document_ID").Value, ResolveID).ToResolverString
					Else
						parentDocCompany &= CLng(Properties(m_Prefix & "DocumentItem_" & m_Prefix & "Document_ID").Value)
					End If
					parentDocCompany = parentDocCompany & ")"
				End If

				' Checked for new items or a changed product only. The query returns the product
				' only when item security is active, the product has a security setting of the
				' given BOID, and it has no security setting linking it to the document's company.
				If (ID = 0 OrElse Properties(m_Prefix & "DocumentItem_Product_ID").HasChanged) Then
					Dim p As Long = CLng(Properties(m_Prefix & "DocumentItem_Product_ID").Value)
					If (p <> 0) Then
						' Each check is wrapped by AddMark with a named label and then AddMark("")
						' to reset it.
						dbs.AddMark("SalesPurchaseDocumentProductSecurity")
						Dim theQuery As String = "SELECT Product_ID FROM terpProducts WHERE Product_ID = " & p & " AND Product_ItemSecurityActive = 1" &
							" AND NOT EXISTS (SELECT 1 FROM terpItemsSecuritySettings WHERE ItemSecuritySetting_Item_ID = Product_ID AND ItemSecuritySetting_Related_Item_ID = " & parentDocCompany & ")" &
							" AND EXISTS (SELECT 1 FROM terpItemsSecuritySettings WHERE ItemSecuritySetting_Item_ID = Product_ID AND ItemSecuritySetting_BOID = " & Portal.GetItemIDbyGUID("cb143c50-ef3d-4b04-aafa-86d00e311519") & ")"
						dbs.AddCheck(CheckType.Empty, theQuery) ' use of correct all to avoid any masking errors due to discrepancies between business logic and the query here
						dbs.AddMark("")
					End If
				End If

				' The financial account is selected only when its item security is active and it
				' is not linked to the document's company.
				If (ID = 0 OrElse Properties(m_Prefix & "DocumentItem_FinancialAccount_ID").HasChanged) Then
					Dim fa As Long = CLng(Properties(m_Prefix & "DocumentItem_FinancialAccount_ID").Value)
					If (fa <> 0) Then
						dbs.AddMark("SalesPurchaseDocumentItemFinancialAccountSecurity")
						Dim theQuery As String = "SELECT FinancialAccount_ID FROM terpFinancialAccounts WHERE FinancialAccount_ID = " & fa & " AND FinancialAccount_ItemSecurityActive = 1" &
							" AND NOT EXISTS (SELECT 1 FROM terpItemsSecuritySettings WHERE ItemSecuritySetting_Item_ID = FinancialAccount_ID AND ItemSecuritySetting_Related_Item_ID = " & parentDocCompany & ")"
						dbs.AddCheck(CheckType.Empty, theQuery) ' use of correct all to avoid any masking errors due to discrepancies between business logic and the query here
						dbs.AddMark("")
					End If
				End If

				' The tax code is selected only when its company filter is active and it has no
				' link to the document's company.
				If CLng(Properties(m_Prefix & "DocumentItem_Taxcode_ID").Value) <> 0 AndAlso
			(ID = 0 OrElse Properties(m_Prefix & "DocumentItem_Taxcode_ID").HasChanged) Then

					dbs.AddMark("SalesPurchaseDocumentItemTaxCodeSecurity")
					Dim theQuery As String = "SELECT Taxcode_ID FROM terpTaxcodes WHERE Taxcode_ID = " & CLng(Properties(m_Prefix & "DocumentItem_Taxcode_ID").Value) &
				" AND Taxcode_CompanyRelationFilterActive = 1" &
				" AND NOT EXISTS (SELECT 1 FROM terpItemsSecuritySettings WHERE ItemSecuritySetting_Item_ID = Taxcode_ID AND ItemSecuritySetting_Related_Item_ID = " & parentDocCompany & ")"
					dbs.AddCheck(CheckType.Empty, theQuery) ' use of correct all to avoid any masking errors due to discrepancies between business logic and the query here
					dbs.AddMark("")
				End If

				' The cost unit is selected when its company differs from the document's company.
				' A NULL company does not match "<>", so such cost units pass.
				If CLng(Properties(m_Prefix & "DocumentItem_CostUnit_ID").Value) <> 0 AndAlso
			(ID = 0 OrElse Properties(m_Prefix & "DocumentItem_CostUnit_ID").HasChanged) Then

					dbs.AddMark("SalesPurchaseDocumentItemCostUnitCompany")
					Dim theQuery As String = "SELECT CostUnit_ID FROM terpCostUnits WHERE CostUnit_ID = " & CLng(Properties(m_Prefix & "DocumentItem_CostUnit_ID").Value) &
				" AND CostUnit_Company_ID <> " & parentDocCompany
					dbs.AddCheck(CheckType.Empty, theQuery) ' use of correct all to avoid any masking errors due to discrepancies between business logic and the query here
					dbs.AddMark("")
				End If
			End If

			' The base save runs after the checks and the refresh have been queued on the same
			' script.
			MyBase.OnSaveInternal(dbs, propertyResolver)
		End Sub

		Protected Overrides Sub OnPropertyChanged(ByVal sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, ByVal OldValue As Object)
			MyBase.OnPropertyChanged(sender, OldValue)
			Select Case sender.Name
				Case m_Prefix & "DocumentItem_Product_ID"
					Dim ProductID As Long = CLng(sender.Value)
				Case m_Prefix & "DocumentItem_DeliveryDate"
					' A delivery date is copied into the target delivery date only while the
					' target is still empty, so a target set by hand is kept.
					If Properties(m_Prefix & "DocumentItem_TargetDeliveryDate").ManagedValue = Nothing Then
						Properties(m_Prefix & "DocumentItem_TargetDeliveryDate").ManagedValue = CDate(Properties(m_Prefix & "DocumentItem_DeliveryDate").Value)
					End If
			End Select
		End Sub

		Protected Overrides Sub SetReadOnly()
			' The flag is reset first so the base class decides from scratch. The item is then
			' locked if the parent is read-only, if it is completed, or if it is saved but not
			' attached to its own loaded document.
			Me.ReadOnly = False
			MyBase.SetReadOnly()
			If (Me.ReadOnly = False) Then
				If (Parent IsNot Nothing) AndAlso (Parent.ReadOnly = True) Then Me.ReadOnly = True
				If CBool(Properties(Prefix & "DocumentItem_Completed").Value) Then Me.ReadOnly = True
				If (Me.ID <> 0) AndAlso (Not HasDocumentParent()) Then Me.ReadOnly = True
			End If
		End Sub

		<System.ComponentModel.Description("Gibt die ID vom  Dokument zurück.")>
		Public Function HasDocumentParent() As Boolean
			If Parent Is Nothing Then Return False
			' True only when the loaded parent's ID equals the document ID stored on the item; a
			' new item, whose stored ID is a placeholder, depends on how CLng treats that value.
			Return Parent.ID = CLng(Properties(Prefix & "DocumentItem_" & Prefix & "Document_ID").Value)
		End Function

		Public Overridable Sub UpdateCurrencyAmounts()
		End Sub

		''' <summary>
		''' sender holds an amount in document currency. Its "CC", "FAC" and "BC" sibling properties
		''' are derived from it. Nothing is written when the document currency is 0.
		''' </summary>
		Protected Overridable Sub UpdateCurrencyAmount(ByVal sender As BusinessProperty)

			Dim clientID As Long = CLng(GetParentPropertyValue(Prefix & "Document_Company_ID"))

			Dim documentInput_CC_CurrencyRate As Decimal = CDec(GetParentPropertyValue(Prefix & "Document_Input_CurrencyRate"))
			Dim documentBC_CurrencyRate As Decimal = CDec(GetParentPropertyValue(Prefix & "Document_CurrencyRate"))

			Dim documentCurrencyID As Long = CLng(GetParentPropertyValue(Prefix & "Document_Currency_ID"))

			Dim documentCC_CurrencyID As Long = CLng(GetParentPropertyValue(Prefix & "Document_CC_Currency_ID"))
			Dim documentCC_CurrencyRate As Decimal = CDec(GetParentPropertyValue(Prefix & "Document_CC_CurrencyRate"))

			Dim itemFAC_CurrencyID As Long = CLng(Properties(Prefix & "DocumentItem_FAC_Currency_ID").Value)
			Dim itemFAC_CurrencyRate As Decimal = CDec(Properties(Prefix & "DocumentItem_FAC_CurrencyRate").Value)

			If (documentCurrencyID = 0) Then Exit Sub

			Dim calc As Nortavex.Business.ICurrencyCalculator = Nortavex.Business.CurrencyCalculatorFactory.Instance

			Dim value As Decimal = CDec(sender.Value)
			Dim ccValue As Decimal = value
			' Example: 100 in document currency with a different CC currency becomes
			' ChangeUsingRate(100, document, CC, input rate); with the same currency, ccValue
			' stays 100.
			If (documentCC_CurrencyID <> documentCurrencyID) Then
				ccValue = calc.ChangeUsingRate(value, documentCurrencyID, documentCC_CurrencyID, documentInput_CC_CurrencyRate)
			End If

			Properties(sender.Name & "CC").ManagedValue = ccValue

			' FAC reuses ccValue or the document value when its currency matches one of them.
			' Otherwise it converts from CC at documentCC_CurrencyRate / itemFAC_CurrencyRate,
			' e.g. 1.2 / 0.8 = 1.5. A zero FAC rate is allowed only for a zero amount.
			If (itemFAC_CurrencyID <> 0) Then
				If (itemFAC_CurrencyID = documentCC_CurrencyID) Then
					Properties(sender.Name & "FAC").ManagedValue = ccValue
				ElseIf (itemFAC_CurrencyID = documentCurrencyID) Then
					Properties(sender.Name & "FAC").ManagedValue = value
				Else
					If (itemFAC_CurrencyRate <> 0) Then
						Properties(sender.Name & "FAC").ManagedValue = calc.ChangeUsingRate(ccValue, documentCC_CurrencyID, itemFAC_CurrencyID, documentCC_CurrencyRate / itemFAC_CurrencyRate)
					ElseIf (value <> 0) Then
						Throw New InvalidOperationException(String.Format("Exchange rate for the FAC-Currency is not defined. Currency amount cannot be updated. FAC currency: {0}. Document amount: {1}", itemFAC_CurrencyID, value))
					Else
						Properties(sender.Name & "FAC").ManagedValue = 0
					End If
				End If
			End If

			' The base-currency amount is converted from CC at the CC rate only when the base
			' differs from both CC and the document currency; otherwise the matching amount is
			' copied.
			If (documentCC_CurrencyID <> 0) Then
				If (calc.BaseCurrency.Id <> documentCC_CurrencyID) Then
					If (calc.BaseCurrency.Id <> documentCurrencyID) Then
						Properties(sender.Name & "BC").ManagedValue = calc.ChangeUsingRate(ccValue, documentCC_CurrencyID, calc.BaseCurrency.Id, documentCC_CurrencyRate)
					Else
						Properties(sender.Name & "BC").ManagedValue = value
					End If
				Else
					Properties(sender.Name & "BC").ManagedValue = ccValue
				End If
			End If
		End Sub

		''' <summary>
		''' After the parent document closes, the item can no longer be saved against it, so it is
		''' locked and the reference is dropped.
		''' </summary>
		Private Sub m_Parent_Closed(ByVal sender As OblaTec.BW2Browser.BusinessObjects.BusinessItem) Handles m_Parent.Closed
			Me.ReadOnly = True
			m_Parent = Nothing
		End Sub

		Private Sub m_Parent_ReadOnlyChanged(ByVal sender As OblaTec.BW2Browser.BusinessObjects.BusinessItem) Handles m_Parent.ReadOnlyChanged
			' Locking only goes one way: the parent becoming writable again does not unlock the
			' item.
			If (Parent.ReadOnly = True) Then Me.ReadOnly = True
		End Sub

		Private Sub DocumentItemBase_Closed(ByVal sender As OblaTec.BW2Browser.BusinessObjects.BusinessItem) Handles MyBase.Closed
			m_Parent = Nothing
		End Sub

		Protected Overrides Sub SetUserValidationRulesSQL()
			MyBase.SetUserValidationRulesSQL()
			' Narrows the lookup lists to the document's company. Rules are appended with AND to
			' any existing rule, e.g. a rule "X" becomes "X AND (CostUnit_Company_ID IS NULL OR
			' CostUnit_Company_ID = 4)" for company 4.
			If Me.Parent IsNot Nothing AndAlso Me.Parent.Properties.Exists(Me.Prefix & "Document_Company_ID") Then
				Dim ClientID As Long = CType(Me.Parent.Properties(Me.Prefix & "Document_Company_ID").Value, Long)

				Dim funcProperty As BusinessProperty = Me.Properties(Me.Prefix & "DocumentItem_FinancialAccount_ID")
				If Not String.IsNullOrEmpty(funcProperty.UserValidationRuleSQL) Then funcProperty.UserValidationRuleSQL &= " AND "
				' A financial account is offered when its item security is off or it has a
				' security setting linking it to the company.
				funcProperty.UserValidationRuleSQL &= " (FinancialAccount_ItemSecurityActive = 0 " &
		  "  OR FinancialAccount_ID IN " &
		  " (SELECT ItemSecuritySetting_Item_ID " &
		  " FROM terpItemsSecuritySettings " &
		  "  WHERE ItemSecuritySetting_Item_ID = FinancialAccount_ID AND ItemSecuritySetting_Related_Item_ID = " & ClientID & " ))"
				funcProperty = Nothing

				Dim resProperty As BusinessProperty = Me.Properties(Me.Prefix & "DocumentItem_CostUnit_ID")
				If Not String.IsNullOrEmpty(resProperty.UserValidationRuleSQL) Then resProperty.UserValidationRuleSQL &= " AND "
				resProperty.UserValidationRuleSQL &= "(CostUnit_Company_ID IS NULL OR CostUnit_Company_ID = " & ClientID & ")"
				resProperty = Nothing
			End If
		End Sub

	End Class

End Namespace
