' Drives a two-grid screen for clearing open debtor sales documents by hand. TG1 lists candidate
' documents and TG2 lists the ones chosen for clearing. The chosen document IDs live in m_ids, and
' RefreshData turns them into SQL restrictions, so a chosen document is filtered out of TG1 and
' into TG2. Every TG2 refresh triggers RefreshSaldo, which writes the balance into runtime
' properties, and RefreshButtons then enables only the closing actions that fit that balance. Each
' closing action builds ClearingParameters from TG2's rows and hands them to the debtor clearing
' service, with an OpenBalance for any remaining amount.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports Nortavex.Business.Constants.FinancialAccount
Imports Nortavex.ObjectModel
Imports Nortavex.Business

Namespace Financials.Debtors

	''' <summary>
	''' The selection state is m_ids, and it is changed only by OnBeforeLayout, AddItems and
	''' RemoveItems, each of which then calls RefreshData.
	''' </summary>
	<Description("Die Klasse behandelt den manuellen Zahlungsausgleich im Debitor.")>
	Public Class ClearingPayment
		Inherits BusinessSuiteBase


		' ids = Saldo notierte ID
		Private ReadOnly m_ids As ArrayList = New ArrayList
		' Größe der Saldo Anzeige beim Klären von Rechnungen
		Private m_font As Font


		''' <summary>
		''' Indexes of the two toolbar cells in TG2 for the balance display and the closing actions;
		''' -1 means OnLayout has not created them yet.
		''' </summary>
		Private m_CellNoSaldo As Integer = -1
		Private m_CellNo As Integer = -1


		''' <summary>
		''' These four IDs are read with CLng, so the runtime properties must hold numeric values
		''' before CreateClearingParameters uses them.
		''' </summary>
		Public ReadOnly Property CompanyId As Long
			Get
				Return CLng(Properties("Runtime_Company_ID").Value)
			End Get
		End Property

		Public ReadOnly Property CompanySiteId As Long
			Get
				Return CLng(Properties("Runtime_CompanySite_ID").Value)
			End Get
		End Property

		Public ReadOnly Property AccountId As Long
			Get
				Return CLng(Properties("Runtime_Account_ID").Value)
			End Get
		End Property

		Public ReadOnly Property CurrencyId As Long
			Get
				Return CLng(Properties("Runtime_Currency_ID").Value)
			End Get
		End Property

		''' <summary>
		''' Takes every row currently loaded in TG2, pairing each document ID with its business
		''' object ID, so the grid must already be refreshed to match m_ids.
		''' </summary>
		Private Function CreateClearingParameters() As Finance.Clearing.ClearingParameters
			Dim parameters = New Finance.Clearing.ClearingParameters(CompanyId, CompanySiteId, AccountId, CurrencyId)
			Dim tbl = CType(Host.Control("TG2"), TreeGrid).InnerTable
			For i As Integer = 0 To tbl.RowCount - 1
				parameters.AddDocumentId(New ItemUniqueId(tbl.GetValueAsInt64(i, "SalesDocument_ID"), tbl.GetValueAsInt64(i, "SalesDocument_BOID")))
			Next
			Return parameters
		End Function

		''' <summary>
		''' Computed from TG2's loaded rows; the date prompts use it as both the default and the
		''' lowest allowed clearing date.
		''' </summary>
		Private Function GetEarliestPossibleClearingDate() As DateTime
			Return New DebtorClearingPaymentMethods(Portal).GetEarliestPossibleClearingDate(CType(Host.Control("TG2"), TreeGrid).InnerTable)
		End Function

		<Description("Initialisierung der Properties und Menues.")>
		Protected Overrides Sub OnCreate()
			MyBase.OnCreate()
			Dim menutmp As InfoMenuItem
			' The saldo properties are written by RefreshSaldo and read by RefreshButtons and the
			' CreatePaymentReduction check.
			Properties.Add("Runtime_Account_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True) ' Konto
			Properties.Add("Runtime_Currency_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True) ' Währung
			Properties.Add("Runtime_CompanySite_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True) ' Mandant
			Properties.Add("Runtime_Company_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True) ' Unternehmen
			Properties.Add("Runtime_DebtorRelationGuid", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True)
			Properties.Add("Runtime_Saldo_Total", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True)
			Properties.Add("Runtime_Saldo_Negativ", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True)
			Menus.Add("Close", "Close")
			Menus.Add("SavePaymentClose", "SavePaymentClose", "flag-complete")
			Menus.Add("AddItems", "AddItemToPayment", "arrowdown")
			Menus.Add("RemoveItem", "RemoveItemFromPayment", "arrowup")
			Menus.Add("CreatePaymentReduction", "CloseWithCreatePaymentReduction", "FinReceivablesDeduct")
			Menus.Add("CreateAdditionalRevenue", "CloseWithCreateAdditionalRevenue", "FinReceivablesAdd")
			' A fixed label sized to its text; the second info item starts with an empty caption,
			' and RefreshButtons fills in its text and colour.
			menutmp = Menus.AddInfoMenuItem("Saldo:", "Saldo:")
			menutmp.SetSize(0)
			menutmp.AutoSize = True
			menutmp.Alignment = TextAlignment.Left
			Menus.AddInfoMenuItem("Saldo", "")
		End Sub

		Protected Overrides Sub OnBeforeLayout()
			MyBase.OnBeforeLayout()
			' With 1=0, TG2 shows nothing until RefreshData sets the real restriction.
			CType(Host.Control("TG2"), TreeGrid).SQLAdditionalRestrictions("Relations") = "1=0"
			' Created on each layout pass, handed to the Saldo item in RefreshButtons and disposed
			' in OnDispose.
			m_font = New Font(Application.CurrentStyle.FontName, 10, FontStyle.Bold, GraphicsUnit.Point)
			' When a debtor relation is preset, every matching document of that relation is
			' preselected; single quotes in the value are doubled before it goes into the SQL
			' text.
			If Not Properties("Runtime_DebtorRelationGuid").IsEmpty Then
				Dim add As String = CStr(Properties("Runtime_DebtorRelationGuid").Value)
				Dim tbl As Table = GetTable(ReplaceSQL("[{SQLTemplate.SalesDocuments.SelectSalesDocumentsStandard}] WHERE [{SQLTemplate.SalesDocuments.WhereStatusDebtorActive}] AND SalesDocument_Edit_Status_Dimension_ID=[{GetItemIDbyGuid(c8a01e59-a7f0-426f-808e-1fa1df74bd17)}] AND COALESCE (SalesDocument_Remittance_Status_Dimension_ID, 0) <> " &
									CStr(Portal.GetItemIDbyGUID("e995c884-fdd6-44b7-a309-5620e2ef81c3")) &
									" AND SalesDocument_BOID IN (" & Portal.ConfigurationInfo.BusinessObjectGroupInfos("c4ced81c-adc6-4b25-a9c4-c8f43bdfc0d8").MembersID & ") AND SalesDocument_DebtorRelationGuid='" & Replace(add, "'", "''") & "'", True))
				For i As Integer = 0 To tbl.RowCount - 1
					m_ids.Add(CLng(tbl.GetValue(i, "SalesDocument_ID")))
				Next
				RefreshData()
			End If
		End Sub

		Protected Overrides Sub OnLayout()
			MyBase.OnLayout()
			Dim TG1 As TreeGrid = CType(Host.Control("TG1"), TreeGrid)
			' Each filter is added only if its key is absent, so repeated layouts keep existing
			' values; a value of 0 adds no filter.
			If Not TG1.SQLAdditionalRestrictions.ContainsKey("Accounts") Then
				Dim account As Long = CLng(Properties("Runtime_Account_ID").Value)
				If account <> 0 Then
					TG1.SQLAdditionalRestrictions("Accounts") = "SalesDocument_Account_ID=" & CStr(account)
				End If
			End If

			If Not TG1.SQLAdditionalRestrictions.ContainsKey("Currency") Then
				Dim currency As Long = CLng(Properties("Runtime_Currency_ID").Value)
				If currency <> 0 Then
					TG1.SQLAdditionalRestrictions("Currency") = "SalesDocument_Currency_ID=" & CStr(currency)
				End If
			End If

			If Not TG1.SQLAdditionalRestrictions.ContainsKey("CompanySite") Then
				Dim Mandant As Long = CLng(Properties("Runtime_CompanySite_ID").Value)
				If Mandant <> 0 Then
					TG1.SQLAdditionalRestrictions("CompanySite") = "SalesDocument_CompanySite_ID=" & CStr(Mandant)
				End If
			End If
			TG1.EnableActions = False

			Dim TG2 As TreeGrid = CType(Host.Control("TG2"), TreeGrid)
			TG2.EnableActions = False
			' The cells are created only once, because m_CellNo stays non-negative after the first
			' layout.
			If m_CellNo < 0 Then
				m_CellNoSaldo = TG2.ToolBar.AddCell(False)
				m_CellNo = TG2.ToolBar.AddCell(False)
			End If
			With TG2.ToolBar
				.AddSeparator(m_CellNoSaldo)
				.Add(Menus("Saldo:"), True, m_CellNoSaldo)
				.Add(Menus("Saldo"), True, m_CellNoSaldo)
				.Add(Menus("SavePaymentClose"), True, m_CellNo)
				.Add(Menus("CreateAdditionalRevenue"), True, m_CellNo)
				.Add(Menus("CreatePaymentReduction"), True, m_CellNo)
			End With
			Host.SetSplitterMinHeight(300)
		End Sub

		Protected Overrides Sub OnFillToolBar()
			MyBase.OnFillToolBar()

			Host.ToolBar.Add(Menus("Close"), True, 0)
		End Sub

		Protected Overrides Sub OnDispose()
			MyBase.OnDispose()
			m_font.Dispose()
			m_font = Nothing
		End Sub

		Protected Overrides Sub OnSyncUIState(sender As BusinessProperty)
			MyBase.OnSyncUIState(sender)
			' On an account or currency change, both grids get restrictions keyed by the property
			' name and are re-queried, which in turn refreshes the balance through the
			' RefreshingData event.
			If Not sender Is Nothing AndAlso (sender.Name = "Runtime_Account_ID" OrElse sender.Name = "Runtime_Currency_ID") Then
				Dim TG1 As TreeGrid = CType(Host.Control("TG1"), TreeGrid)
				Dim TG2 As TreeGrid = CType(Host.Control("TG2"), TreeGrid)
				AddSQLRestriction(TG1, "Runtime_Account_ID", "SalesDocument_Account_ID")
				AddSQLRestriction(TG2, "Runtime_Account_ID", "SalesDocument_Account_ID")
				AddSQLRestriction(TG1, "Runtime_Currency_ID", "SalesDocument_Currency_ID")
				AddSQLRestriction(TG2, "Runtime_Currency_ID", "SalesDocument_Currency_ID")
				TG1.RefreshData()
				TG2.RefreshData()
			End If
		End Sub

		Protected Overrides Sub OnControlEvent(sender As BW2Browser.Forms.Control, e As ControlEventArg)
			MyBase.OnControlEvent(sender, e)
			' Double-clicking moves documents: in TG1 it adds them, in TG2 it removes them.
			If sender.Name = "TG1" AndAlso e.Name = "DoubleClickRow" Then
				AddItems()
				e.Handled = True
			ElseIf sender.Name = "TG2" AndAlso e.Name = "DoubleClickRow" Then
				RemoveItems()
				e.Handled = True
			ElseIf sender.Name = "TG1" AndAlso TypeOf e Is TreeGrid.OnShowContextMenu Then
				' Only non-link rows get the custom menu; TG1 offers it only when it has rows.
				If Not CType(e, TreeGrid.OnShowContextMenu).IsLink Then
					If CType(sender, TreeGrid).InnerTable.RowCount > 0 Then
						Dim tmpmenu As New MenuBar
						tmpmenu.Add(Menus("AddItems"))
						CType(sender, TreeGrid).RowContextMenu = tmpmenu
						e.Handled = True
					End If
				End If
			ElseIf sender.Name = "TG2" AndAlso TypeOf e Is TreeGrid.OnShowContextMenu Then
				' In TG2 the event is marked handled even when RemoveItem is disabled, so no row
				' menu appears then.
				If Not CType(e, TreeGrid.OnShowContextMenu).IsLink Then
					If Menus("RemoveItem").Enabled Then
						Dim tmpmenu As New MenuBar
						tmpmenu.Add(Menus("RemoveItem"))
						CType(sender, TreeGrid).RowContextMenu = tmpmenu
					End If
					e.Handled = True
				End If
			End If
			' This is how the balance follows every change of m_ids: RefreshData re-queries TG2,
			' and its RefreshingData event lands here.
			If e.Name = "RefreshingData" AndAlso sender.Name = "TG1" Then
				Menus("AddItems").Enabled = CType(sender, TreeGrid).InnerTable.RowCount > 0
			End If
			If e.Name = "RefreshingData" AndAlso sender.Name = "TG2" Then
				RefreshSaldo()
			End If
		End Sub

		Protected Overrides Sub OnMenuItemClick(Key As String, button As MouseButtons)
			MyBase.OnMenuItemClick(Key, button)
			Select Case Key
				Case "Close"
					Close()
				Case "SavePaymentClose"
					Dim earliestPossibleClearingDate = GetEarliestPossibleClearingDate()
					' The dialog allows any date from the earliest possible date up to
					' DateTime.MaxValue.
					Dim clearDate = Application.InputDate(Me, "EnterClearingPaymentDate", earliestPossibleClearingDate, earliestPossibleClearingDate, DateTime.MaxValue, "EnterClearingPaymentDateTitle", "msgbox2")
					' Nothing for a DateTime is DateTime.MinValue, so clearing runs only for a
					' date after it, and only the date part is passed on.
					If clearDate > Nothing Then
						Dim parameters = CreateClearingParameters()
						parameters.ClearingDate = clearDate.Date
						ContainerFactory.GetItem(Of Finance.Clearing.IDebtorClearingService)().ClearDocuments(parameters)
						Close()
					End If
				Case "AddItems"
					AddItems()
				Case "RemoveItem"
					RemoveItems()
				Case "CreatePaymentReduction"
					' The total equals minus rest when every counted row is negated into rest. For
					' example, two such rows of 100 and 50 give rest 150 and total -150, which
					' throws.
					If Properties("Runtime_Saldo_Total").ValueAsDecimal = -Properties("Runtime_Saldo_Negativ").ValueAsDecimal Then
						Throw New LocalizableException("ClosingDocumentNoPaymentException", "There is no payment for invoice. You  should create a credit note from the invoice(s) and close the invoice(s) with these credit notes.")
					End If

					Dim earliestPossibleClearingDate = GetEarliestPossibleClearingDate()
					' The dialog gets the reduction-of-revenues object ID. A Nothing result leaves
					' everything unchanged; otherwise the whole total becomes the open balance
					' with the chosen account, text and tax code.
					Dim parameters = SettleDocumentsParameters.GetValues(Me, CompanyId, Nortavex.Business.Constants.Sales.Objects.ReductionOfRevenues.Id, earliestPossibleClearingDate)
					If Not IsNothing(parameters) Then
						Dim clearingParameters = CreateClearingParameters()
						clearingParameters.ClearingDate = parameters.PaymentDate
						Dim openBalance = New Finance.Clearing.OpenBalance(Properties("Runtime_Saldo_Total").ValueAsDecimal, parameters.FinancialAccountId, parameters.Text, parameters.FixedTaxcodeId)
						ContainerFactory.GetItem(Of Finance.Clearing.IDebtorClearingService)().ClearDocuments(clearingParameters, openBalance)
						Close()
					End If
				Case "CreateAdditionalRevenue"
					' Same flow as the reduction case, but using the additional-revenue object ID;
					' RefreshButtons enables it only for a positive total.
					Dim clearingDate As DateTime = GetEarliestPossibleClearingDate()
					Dim parameters = SettleDocumentsParameters.GetValues(Me, CompanyId, Nortavex.Business.Constants.Sales.Objects.AdditionalRevenue.Id, clearingDate)
					If Not IsNothing(parameters) Then
						Dim clearingParameters = CreateClearingParameters()
						clearingParameters.ClearingDate = parameters.PaymentDate
						Dim openBalance = New Finance.Clearing.OpenBalance(Properties("Runtime_Saldo_Total").ValueAsDecimal, parameters.FinancialAccountId, parameters.Text, parameters.FixedTaxcodeId)
						ContainerFactory.GetItem(Of Finance.Clearing.IDebtorClearingService)().ClearDocuments(clearingParameters, openBalance)
						Close()
					End If
			End Select
		End Sub

		<Description("Aktueller Zustand in Grid TG1 und TG2 darstellen.")>
		Private Sub RefreshData()
			Dim TG1 As TreeGrid = CType(Host.Control("TG1"), TreeGrid)
			Dim TG2 As TreeGrid = CType(Host.Control("TG2"), TreeGrid)
			Dim ids As String = Join(m_ids.ToArray, ",")
			If ids = "" Then
				TG1.SQLAdditionalRestrictions("Relations") = ""
				TG2.SQLAdditionalRestrictions("Relations") = "1=0"
			Else
				TG1.SQLAdditionalRestrictions("Relations") = "SalesDocument_ID NOT IN (" & ids & ")"
				TG2.SQLAdditionalRestrictions("Relations") = "SalesDocument_ID IN (" & ids & ")"
			End If
			TG1.RefreshData()
			TG2.RefreshData()
			RefreshButtons()
		End Sub

		<Description("Saldo des Buchungsbelegs aktualisieren.")>
		Private Sub RefreshSaldo()
			Dim TG2 As TreeGrid = CType(Host.Control("TG2"), TreeGrid)
			Dim saldoTotal, rest As Decimal
			saldoTotal = 0
			rest = 0
			For i As Integer = 0 To TG2.InnerTable.RowCount - 1
				Dim saldo As Decimal = CDec(TG2.InnerTable.GetValue(i, "SalesDocument_AmountTotal"))
				Dim BOinfo = Portal.ConfigurationInfo.BusinessObjectInfos(CLng(TG2.InnerTable.GetValue(i, "SalesDocument_BOID")))
				If Not BOinfo.IsInGroup("47247c6c-8513-4c8e-bcd5-9794f736d439") Then
					If BOinfo.IsInGroup("726b0d04-ddce-4863-b3ea-31841ea82434") Then
						If BOinfo.GUID <> "1edebacb-73c6-496c-9005-ac9ab9ac79f6" Then
							rest += saldo
						End If
						saldo = -saldo
					Else
						saldo = 0
					End If
				End If
				saldoTotal += saldo
			Next
			Properties("Runtime_Saldo_Total").Value = saldoTotal
			Properties("Runtime_Saldo_Negativ").Value = rest
			RefreshButtons()
		End Sub

		''' <summary>
		''' A value of 0 clears the filter; otherwise rows with no value also pass, e.g. 7 gives
		''' "SalesDocument_Account_ID IS NULL OR SalesDocument_Account_ID=7".
		''' </summary>
		Private Sub AddSQLRestriction(TG As TreeGrid, propname As String, sqlname As String)
			Dim Value As Long = CLng(Properties(propname).Value)
			If Value = 0 Then
				TG.SQLAdditionalRestrictions(propname) = ""
			Else
				TG.SQLAdditionalRestrictions(propname) = sqlname & " IS NULL OR " & sqlname & "=" & CStr(Value)
			End If
		End Sub

		Private Sub RefreshButtons()
			Dim saldo As Decimal = CDec(Properties("Runtime_Saldo_Total").Value)
			Dim rest As Decimal = CDec(Properties("Runtime_Saldo_Negativ").Value)
			Dim TG1 As TreeGrid = CType(Host.Control("TG1"), TreeGrid)

			' All closing actions need at least one chosen document. A negative total with nonzero
			' rest allows a reduction, a positive total allows additional revenue, and exactly
			' zero allows plain clearing; the earlier example total of 50 enables only additional
			' revenue.
			Menus("CreatePaymentReduction").Enabled = (saldo < 0 AndAlso rest <> 0 AndAlso m_ids.Count <> 0)
			Menus("CreateAdditionalRevenue").Enabled = (saldo > 0 AndAlso m_ids.Count <> 0)
			Menus("SavePaymentClose").Enabled = (saldo = 0) AndAlso m_ids.Count <> 0
			Menus("RemoveItem").Enabled = m_ids.Count <> 0
			Menus("AddItems").Enabled = TG1.InnerTable.RowCount > 0

			Dim TG2 As TreeGrid = CType(Host.Control("TG2"), TreeGrid)

			Dim Menu As InfoMenuItem = CType(Menus("Saldo"), InfoMenuItem)
			Menu.Font = m_font
			' The colour shows the state: blue when nothing is chosen or the total is positive,
			' dark green when balanced and firebrick when negative. The number is formatted in the
			' current culture, e.g. -1234.5 shows as -1,234.50.
			If m_ids.Count = 0 Then
				Menu.ForeColor = Color.Blue
				Menu.CurrentCaption = "0.00"
			ElseIf saldo = 0 Then
				Menu.ForeColor = Color.DarkGreen
				Menu.CurrentCaption = Format(saldo, "#,##0.00")
			Else
				If saldo < 0 Then
					Menu.ForeColor = Color.Firebrick
				ElseIf saldo > 0 Then
					Menu.ForeColor = Color.Blue
				End If
				Menu.CurrentCaption = Format(saldo, "#,##0.00")
			End If
			Menu = Nothing
		End Sub

		<CallableAction(CallableActionMode.None)>
		Public Sub AddItems()
			Dim TG1 As TreeGrid = CType(Host.Control("TG1"), TreeGrid)
			Dim add As String = CStr(TG1.InnerTable.GetValue("SalesDocument_DebtorRelationGuid"))
			Dim tbl As Table = TG1.InnerTable
			For i As Integer = 0 To tbl.RowCount - 1
				If CStr(tbl.GetValue(i, "SalesDocument_DebtorRelationGuid")) = add Then
					m_ids.Add(CLng(tbl.GetValue(i, "SalesDocument_ID")))
				End If
			Next
			RefreshData()
		End Sub

		<CallableAction(CallableActionMode.None)>
		Public Sub RemoveItems()
			Dim TG2 As TreeGrid = CType(Host.Control("TG2"), TreeGrid)
			m_ids.Remove(TG2.SelectedItemID)
			RefreshData()
		End Sub
	End Class
End Namespace
