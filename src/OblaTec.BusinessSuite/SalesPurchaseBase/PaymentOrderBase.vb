' Provides base behaviour for payment order business items. Derived types supply a Prefix, which
' selects table and column names, and a confirmation service. Opening an order fills a runtime
' company ID from its invoice info. A status change toggles whether the order date is editable,
' and a save into Released reschedules the EBICS send job. Item lines of a Released order can be
' confirmed from the Confirm action or from the payment grid's popup menu. Shared actions export
' payment files to disk, import an XML status report, or queue an EBICS status report request.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Kernel
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Global

Imports Nortavex.ContainerFactory
Imports Nortavex.Business
Imports Nortavex.Business.Finance.PaymentOrders
Imports Nortavex.Diagnostics.Extensions
Imports Nortavex.Business.Finance.Messages
Imports Nortavex.Business.Finance.Messages.Iso20022
Imports System.IO
Imports System.Text

Namespace SalesPurchaseBase
	Public MustInherit Class PaymentOrderBase
		Inherits BusinessSuiteBase

		''' <summary>
		''' Prepended to every table and column name queried here, such as Document_Company_ID,
		''' PaymentOrderItem_ID and terp{Prefix}PaymentOrdersItems.
		''' </summary>
		Protected MustOverride Function Prefix() As String

		''' <summary>
		''' ConfirmPaymentOrderLinesInteractive uses this to mark each qualifying line as failed or
		''' successful.
		''' </summary>
		Public MustOverride Function GetPaymentOrderConfirmation() As Nortavex.Business.Finance.PaymentOrders.IPaymentOrderConfirmation

		''' <summary>
		''' Receives errors logged while confirming lines.
		''' </summary>
		Private Shared ReadOnly ts As System.Diagnostics.TraceSource = New System.Diagnostics.TraceSource("Business.Financials.Payments")

		''' <summary>
		''' Filled by OnAfterOpen. It stays 0 for a new order or when no invoice info table comes
		''' back.
		''' </summary>
		Protected ReadOnly Property CompanyId() As Long
			Get
				Return Properties("Runtime_Company_ID").Value
			End Get
		End Property

		''' <summary>
		''' The grid menu, the save hook and the confirmation all check this against the Released or
		''' Closed status.
		''' </summary>
		Protected ReadOnly Property StatusId() As Long
			Get
				Return Properties("PaymentOrder_Status_Dimension_ID").value
			End Get
		End Property

		Protected ReadOnly Property PaymentOrderDate() As Date
			Get
				Return Properties("PaymentOrder_Date").value
			End Get
		End Property

		Protected ReadOnly Property CurrencyCalculator() As ICurrencyCalculator
			Get
				Return Nortavex.Business.CurrencyCalculatorFactory.Instance
			End Get
		End Property

		Protected Overrides Sub OnLayout()
			MyBase.OnLayout()

			' Applies the date lock for the loaded status. OnPropertyChanged repeats this whenever
			' the status changes later.
			Me.PrepareControls(Me.StatusId)
		End Sub

		Protected Overrides Sub OnCreate()
			MyBase.OnCreate()

			' These three runtime properties are added with a default of 0. Only the company ID is
			' set afterwards, in OnAfterOpen.
			Properties.Add("Runtime_Company_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
			Properties.Add("Runtime_Currency_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
			Properties.Add("Runtime_Currency_ExchangeRate", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal, 0)
			' Registered by key so OnControlEvent can add it to the grid popup. OnMenuItemClick
			' handles the click.
			Menus.Add("ConfirmPaymentOrderItem", "ConfirmPaymentOrderItem", "PurchaseAdd", "")
		End Sub

		Protected Overrides Sub OnAfterOpen(ByVal rs As OblaTec.BW2Browser.Database.ResultSet)
			MyBase.OnAfterOpen(rs)

			' A new, unsaved order has ID 0 and so has no invoice info to read.
			If ID <> 0 Then
				' The table name is the order ID followed by _InvoiceInfo; for example, order 42
				' reads table 42_InvoiceInfo.
				Dim rtb As OblaTec.BW2Browser.Tools.Table = rs.GetTable(ID & "_InvoiceInfo")
				If rtb IsNot Nothing Then
					Dim LastValue As Long = 0
					For r As Integer = 0 To rtb.RowCount - 1
						Dim lRunningValue As Long = rtb.GetValue(r, Prefix() & "Document_Company_ID")
						' LastValue starts at 0, so the first row always sets it and the loop
						' exits. The company ID is therefore the first row's value, or 0 when the
						' table has no rows.
						If LastValue = 0 Then
							LastValue = lRunningValue
							Exit For
						End If
					Next
					Properties("Runtime_Company_ID").ManagedValue = LastValue
				End If
			End If
		End Sub

		Protected Overrides Sub OnPropertyChanged(ByVal sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, ByVal OldValue As Object)
			MyBase.OnPropertyChanged(sender, OldValue)

			Select Case sender.Name

				Case "PaymentOrder_Status_Dimension_ID"
					PrepareControls(sender.Value)

			End Select
		End Sub

		Protected Overridable Sub PrepareControls(ByVal DocStatus As Long)
			Try
				' Only the status found by this GUID lookup makes the order date editable; every
				' other status locks it. If an exception occurs, it is logged and the lock stays
				' as it was.
				If DocStatus = Portal.GetItemIDbyGUID("e2d49bbb-519c-4db8-baed-cdfb8a054a60") Then
					Properties("PaymentOrder_Date").ReadOnly = False
				Else
					Properties("PaymentOrder_Date").ReadOnly = True
				End If
			Catch ex As Exception
				Portal.Trace.Log(ex, Me)
			End Try
		End Sub


		Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)

			Select Case sender.Name
				Case "TGPayments"

					If TypeOf e Is OblaTec.BW2Browser.Controls.TreeGrid.OnShowPopupMenu Then
						Dim tg As OblaTec.BW2Browser.Controls.TreeGrid = CType(sender, OblaTec.BW2Browser.Controls.TreeGrid)
						Dim ae As OblaTec.BW2Browser.Controls.TreeGrid.OnShowPopupMenu = CType(e, OblaTec.BW2Browser.Controls.TreeGrid.OnShowPopupMenu)

						' A RowIndex of -1 means the click was not on a row, and indexes beyond
						' the table are ignored as well.
						If ae.RowIndex > -1 AndAlso ae.RowIndex < tg.InnerTable.RowCount Then
							ae.MenuBar.AddSeparator()
							' The separator is already added by this point, so a closed order
							' shows it with no confirm entry after it.
							If StatusId = OblaTec.BusinessSuite.Purchase.Documents.DocumentBase.DocumentStatus.ID.Closed OrElse StatusId = OblaTec.BusinessSuite.Sales.Documents.DocumentBase.DocumentStatus.ID.Closed Then Return

							Dim itemStatus As Long = tg.InnerTable.GetValue(ae.RowIndex, Me.Prefix() & "PaymentOrderItem_Status")
							' Confirm is offered only on a Released order, and only for rows whose
							' item status is neither 3 nor 4.
							If StatusId = Nortavex.Business.Constants.Purchase.Dimensions.DocumentStatusReleased.ID AndAlso itemStatus <> 4 AndAlso itemStatus <> 3 Then ae.MenuBar.Add(Me.Menus("ConfirmPaymentOrderItem"))
						End If
					Else
						MyBase.OnControlEvent(sender, e)
					End If

				Case Else
					MyBase.OnControlEvent(sender, e)
			End Select
		End Sub

		Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As System.Windows.Forms.MouseButtons)
			MyBase.OnMenuItemClick(Key, button)

			Select Case Key
				Case "ConfirmPaymentOrderItem"
					' Confirms every selected row, not just the clicked one. Their IDs narrow the
					' query in ConfirmPaymentOrderLinesInteractive.
					Dim ar() As Long = CType(Me.Host.Control("TGPayments"), OblaTec.BW2Browser.Controls.TreeGrid).GetSelectedIDs()
					ConfirmPaymentOrderLinesInteractive(ar)
			End Select
		End Sub

		Protected Overrides Sub OnSaveInternal(ByVal dbs As OblaTec.BW2Browser.Database.DBScript, ByVal PropertyResolver As System.Collections.Hashtable)
			MyBase.OnSaveInternal(dbs, PropertyResolver)

			' Runs only when this save includes a status change, such as the one made by
			' SetDocumentStatus_Released.
			If Me.Properties("PaymentOrder_Status_Dimension_ID").HasChanged = True Then
				If StatusId = Nortavex.Business.Constants.Purchase.Dimensions.DocumentStatusReleased.ID Then
					' The UPDATE runs only if the lookup of the order's bank account EBICS
					' connector is non-empty. Otherwise the job schedule is left untouched.
					dbs.AddIf(DBCondition.NonEmpty, "SELECT BankAccount_Ebics_ExternalConnector_ID FROM terpBankAccounts WHERE BankAccount_ID=" & CLng(Properties("PaymentOrder_BankAccount_ID").Value))
					' Moves pending EBICS send-order job entries to 15 seconds after the database
					' server's current time.
					dbs.AddSQL("UPDATE terpJobEngineEntries SET JobEngineEntry_ScheduledDate = DATEADD(SECOND, 15, GETDATE()) FROM terpJobEngineEntries WHERE JobEngineEntry_ProcessorCommand_ID IS NULL AND JobEngineEntry_ProcessorJob_ID=" & Nortavex.Business.Constants.Connectivity.Objects.JobDefinitionEbicsSendOrder.Id)
					dbs.AddEndIf()
				End If
			End If
		End Sub

		<CallableAction(CallableActionMode.None)>
		Public Sub Confirm()
			' With no item IDs, every qualifying line of the order is processed.
			ConfirmPaymentOrderLinesInteractive()
		End Sub

		''' <summary>
		''' Returns True unless the bank account restriction says this account's payments may be
		''' created only from account statements.
		''' </summary>
		Protected Function BankAccountAllowsInteractiveConfirmation() As Boolean
			Dim nBankAccountId = Properties("PaymentOrder_BankAccount_ID").ValueAsInt64
			Return Not BankAccountRestrictions.AllowCreatingFromAccountStatementOnly(Me.Portal, Me.UniqueId.Boid, nBankAccountId)
		End Function

		''' <summary>
		''' A non-Released order throws straight to the caller. After the Yes/No prompt, errors are
		''' logged and shown to the user rather than thrown. Failed lines are confirmed as failed,
		''' and Processing and Successful lines as successful. Passing itemIds limits the run to
		''' those lines.
		''' </summary>
		Public Sub ConfirmPaymentOrderLinesInteractive(Optional ByVal itemIds() As Long = Nothing)
			If StatusId <> Nortavex.Business.Constants.Purchase.Dimensions.DocumentStatusReleased.ID Then
				Throw New InvalidOperationException("Cannot process a payment order, status is not [Released]")
			Else
				If MsgBox("ConfirmPaymentOrderLines", "Prime", MessageBoxStyle.Question, MessageBoxButtonStyle.YesNo, Nothing, "") = MessageBoxButton.Yes Then
					Try
						' Placeholders 0 to 3 and 5 take Prefix(), and placeholder 4 takes the
						' order ID. For example, prefix P queries terpPPaymentOrdersItems for
						' PPaymentOrderItem_ID, and only lines in Processing, Successful or Failed
						' status qualify.
						Dim sql As String = String.Format("SELECT {0}PaymentOrderItem_ID, {1}PaymentOrderItem_Status
FROM terp{2}PaymentOrdersItems
WHERE {3}PaymentOrderItem_PaymentOrder_ID = {4}
AND {5}PaymentOrderItem_Status IN (
{6}
,{7}
,{8})", Prefix(), Prefix(), Prefix(), Prefix(), ID, Prefix(), CInt(PaymentOrderItemStatus.Processing), CInt(PaymentOrderItemStatus.Successful), CInt(PaymentOrderItemStatus.Failed))

						If itemIds IsNot Nothing Then
							sql &= String.Format(" AND {0}PaymentOrderItem_ID IN ({1})", Prefix(), String.Join(",", itemIds))
						End If

						Dim itemsTable As OblaTec.BW2Browser.Tools.Table = GetTable(sql)
						' An empty result, including selected IDs that are not in a qualifying
						' status, is reported through the catch below as already confirmed.
						If itemsTable.RowCount = 0 Then
							Throw New InvalidOperationException("Cannot confirm payment order item, it Is already confirmed")
						End If

						' Pending edits are saved and the lock is released before lines change.
						' ReadOnly then blocks edits, and through OnQueryActionRestriction it also
						' disables the Confirm action.
						If NeedsSave Then Save()
						Unlock()
						Me.ReadOnly = True

						Dim p As Nortavex.Business.Finance.PaymentOrders.IPaymentOrderConfirmation = GetPaymentOrderConfirmation()

						For i As Integer = 0 To itemsTable.RowCount - 1
							Dim itemId As Long = itemsTable.GetValueAsInt64(i, Prefix() & "PaymentOrderItem_ID")
							If itemsTable.GetValueAsInt32(i, Prefix() & "PaymentOrderItem_Status") = PaymentOrderItemStatus.Failed Then
								p.ConfirmFailed(itemId, Nothing)
							Else
								' Checked for each non-failed line. A throw here stops the loop,
								' and lines confirmed earlier in the same run stay confirmed.
								If Not BankAccountAllowsInteractiveConfirmation() Then
									Throw New BW2CancelledException("PaymentOrderCanBeConfirmedFromAccountStatementOnly", Nothing)
								End If
								p.ConfirmSuccess(itemId)
							End If
						Next
					Catch ex As Exception
						ts.Error1(ex, "ErrorOnConfirming")
						ShowInformation(Of IInteractive)(ex.Message, "Prime", True, Nothing)
					Finally
						' Runs after both success and failure, so editability is restored before
						' UpdateProperties(False) runs.
						Me.ReadOnly = False
					End Try

					UpdateProperties(False)
				End If
			End If

		End Sub


		<CallableAction(CallableActionMode.SharedAction)>
		Public Shared Sub LoadStatusReport(ByVal aci As OblaTec.BW2Browser.BusinessObjects.ActionCallerInfo)
			' Only a single .xml file can be picked, and cancelling the dialog does nothing.
			Dim ofd As New OpenFileDialog()
			ofd.AddExtension = True
			ofd.CheckFileExists = True
			ofd.CheckPathExists = True
			ofd.DereferenceLinks = True
			ofd.DefaultExt = "xml"
			ofd.Filter = "XML files (*.xml)|*.xml"
			ofd.Multiselect = False

			If ofd.ShowDialog = System.Windows.Forms.DialogResult.OK Then
				' The whole file is read as text, and the processing summary is shown on the
				' calling item. Parse and processing errors are not caught here.
				Dim result As String = ProcessPain002(File.ReadAllText(ofd.FileName), aci.GetCallingBusinessItem(False).Portal)
				aci.GetCallingBusinessItem(False).ShowInformation(Of IInteractive)(result, "Prime", False, Nothing)
			End If
		End Sub

		''' <summary>
		''' The parser factory chooses a parser based on the content, and the parsed report goes to
		''' the status report processor. A report service then turns the result into text in the
		''' user's current language.
		''' </summary>
		Private Shared Function ProcessPain002(ByVal content As String, ByVal portal As Portal) As String
			Dim report As PaymentStatusReportData = CType(New PaymentStatusReportParserFactory(), IPaymentStatusReportParserFactory).GetPaymentStatusReportParser(content).ParsePaymentStatusReport(content)
			Dim result As StatusReportProcessingResult = GetItem(Of Nortavex.Business.Finance.PaymentOrders.IStatusReportProcessor)(Nothing).ProcessMessage(report)
			Return GetItem(Of Nortavex.Business.Finance.PaymentOrders.IStatusReportProcessingReport)(Nothing).GetText(result, portal.User.CurrentLanguageNumber)
		End Function

		Protected Overrides Sub OnQueryActionRestriction(ByVal cea As Forms.ControlEventArg)
			MyBase.OnQueryActionRestriction(cea)

			Select Case cea.Name
				Case "ActionRestrictionQuery"
					Select Case cea.StringArgument("ActionKey")
						Case "Confirm"
							Try
								' Confirm is disabled while the order is read-only, which includes
								' the time ConfirmPaymentOrderLinesInteractive is running. Errors
								' during the check are swallowed, so the action keeps its default
								' restriction.
								If Me.ReadOnly Then
									cea.Argument("Restriction") = Infos.ActionInfo.ActionRestrictionStyle.Disable
									cea.Handled = True
								End If
							Catch
							End Try
					End Select
			End Select
		End Sub

		Private Sub PaymentOrder_ReadOnlyChanged(ByVal sender As BusinessObjects.BusinessItem) Handles MyBase.ReadOnlyChanged
			' Re-evaluates the toolbar so the Confirm restriction follows the read-only state.
			UpdateToolBar()
		End Sub

		<CallableAction(CallableActionMode.None)>
		Public Sub SetDocumentStatus_Released()
			' The following Save passes through OnSaveInternal, which reschedules the EBICS send
			' job because the status changed.
			Properties("PaymentOrder_Status_Dimension_ID").ManagedValue = Constants.Purchase.Dimensions.DocumentStatusReleased.Id
			SetReadOnly()
			Save()
		End Sub

		<CallableAction(CallableActionMode.SharedAction)>
		Public Shared Sub ExportFiles(ByVal aci As BusinessObjects.ActionCallerInfo)
			' Does nothing when no orders are selected or there is no calling item.
			If aci.RelatedItemIDRange Is Nothing OrElse aci.RelatedItemIDRange.Length = 0 OrElse aci.GetCallingBusinessItem(False) Is Nothing Then Return
			Dim p As Portal = aci.GetCallingBusinessItem(False).Portal

			' Counts the selected orders whose bank account has an EBICS connector. A single such
			' order blocks the whole export.
			Dim Sql = "SELECT COUNT(1) FROM terpPaymentOrders INNER JOIN terpBankAccounts ON PaymentOrder_BankAccount_ID = BankAccount_ID" & " WHERE Not BankAccount_Ebics_ExternalConnector_ID Is NULL" & " And PaymentOrder_ID IN (" & String.Join(", ", aci.RelatedItemIDRange) & ")"

			If CLng(p.GetSQLValue(Sql)) > 0 Then
				aci.GetCallingBusinessItem(False).ShowInformation(Of IInteractive)("PaymentOrderExportFailedEbics", "Prime", True, Nothing)
				Return
			End If

			Dim FirstOrderID As Long = aci.RelatedItemIDRange(0)
			Dim FirstBoId = p.GetItemBOGUID(FirstOrderID)
			' The folder comes from the user setting of the first order's business object, so all
			' orders go to one folder. An empty path ends the export.
			Dim exportFolder As String = PaymentProposalBase.GetFileSaveFolderPath(p.User.GetSetting(FirstBoId), p.Application.Interactive)
			If String.IsNullOrEmpty(exportFolder) Then Return
			Directory.CreateDirectory(exportFolder)
			Dim errorBuilder = New StringBuilder
			For Each orderId In aci.RelatedItemIDRange
				Dim fileName As String = Nothing
				Dim order As BusinessItem = Nothing
				Try
					' Each order is opened, written and closed separately, so one failure does not
					' stop the rest.
					order = p.OpenItem(orderId, BusinessItem.OpenStyle.Normal, Nothing)
					fileName = CStr(order.Properties("PaymentOrder_FileName").Value)
					File.WriteAllText(Path.Combine(exportFolder, fileName), CStr(order.Properties("PaymentOrder_File").Value))
					' The export date is stamped only on the first export. A re-export keeps the
					' original date and closes without saving.
					If order.Properties("PaymentOrder_DateExport").Value Is Nothing Then
						order.Properties("PaymentOrder_DateExport").Value = Date.Now
						order.SaveAndClose()
					Else
						order.Close()
					End If
				Catch ex As Exception
					' A failure that occurs before the order is opened is rethrown. That ends the
					' whole export and skips the error summary.
					If order Is Nothing Then Throw
					Dim orderName As String = If(Not String.IsNullOrEmpty(fileName), fileName, CStr(order.Properties("PaymentOrder_Name").Value))
					' Any file already written for a failed order is deleted.
					If Not String.IsNullOrEmpty(fileName) Then
						Dim targetFile As String = Path.Combine(exportFolder, fileName)
						If File.Exists(targetFile) Then File.Delete(targetFile)
					End If
					Dim template As String = p.Translation.GetFieldCurrentCaption("PaymentOrderExportFailed", Nothing)
					' The translated template gets the file name, or the order name when no file
					' name was read, as its first argument and the error text as its second. Each
					' failed order adds one line.
					errorBuilder.Append(String.Format(template, orderName, ex.Message)).Append(Environment.NewLine)
				Finally
					' Closes any order left open after the write or the save threw.
					If order IsNot Nothing AndAlso Not order.IsClosed Then order.Close()
				End Try
			Next
			If errorBuilder.Length > 0 Then aci.GetCallingBusinessItem(False).ShowInformation(Of IInteractive)(errorBuilder.ToString(), "Prime", True, Nothing)
		End Sub

		<CallableAction(CallableActionMode.None)>
		Public Sub DownloadEbicsOrderStatus()
			' Only ISO 20022 payment files can request a status report here.
			If Properties("PaymentOrder_PaymentFile_Type_Dimension_ID").ValueAsInt64 <> Constants.Finance.Dimensions.PaymentFileTypeIso20022.Id Then
				Throw New Nortavex.LocalizableException("WrongPaymentFileType")
			Else
				Dim nPaymentOrderId As Long = ID

				' The first query finds this order's Pain001 transactions in a sent or
				' awaiting-report status. The second finds any Pain002 transaction already
				' recorded. GetTables returns their results in the same order.
				Dim sWhereClausePart1 = " AND EbicsTransaction_Type = " & Nortavex.Connectivity.Ebics.EbicsTransactionType.Pain001 & " AND EbicsTransaction_Status_Dimension_ID IN (" & Constants.Finance.Dimensions.EbicsTransactionStatusSent.Id & ", " & Constants.Finance.Dimensions.EbicsTransactionStatusFinishedWithoutStatusReport.Id & ", " & Constants.Finance.Dimensions.EbicsTransactionStatusPendingForStatusReport.Id & ")"
				Dim sWhereClausePart2 = " AND EbicsTransaction_Type = " & Nortavex.Connectivity.Ebics.EbicsTransactionType.Pain002
				Dim sSql = "SELECT EbicsTransaction_Id, EbicsTransaction_Identifier, EbicsTransaction_ExternalConnector_Id " & " FROM terpEbicsTransactions " & " WHERE EbicsTransaction_PaymentOrder_ID=" & nPaymentOrderId
				Dim sManySql() As String = New String() {sSql & sWhereClausePart1, sSql & sWhereClausePart2}

				Dim aTables As OblaTec.BW2Browser.Tools.Table() = GetTables(sManySql)

				If (aTables(0).RowCount() = 0) Then
					Throw New Nortavex.LocalizableException("EbicsNoPaymentInitiation", "Impossible to request payment order status report. Payment order is not sent yet or aready closed.")
				End If

				If (aTables(1).RowCount() > 0) Then
					Throw New Nortavex.LocalizableException("EbicsPaymentStatusReportAlreadyDone", "Impossible to request payment order status record. It's already received.")
				End If

				' Only the first matching initiation row supplies both the connector ID and the
				' transaction ID.
				Dim nEbicsExternalConnectorId = aTables(0).GetValueAsInt64(0, "EbicsTransaction_ExternalConnector_Id")

				If (nEbicsExternalConnectorId = 0) Then
					Throw New Nortavex.LocalizableException("EbicsConnectorNotSet", "No EBICS connector is assigned to this bank account")
				End If

				Dim nEbicsTransactionId = aTables(0).GetValueAsInt64(0, "EbicsTransaction_Id")

				Try

					Using s = Portal.CreateDBScript()
						s.AddBeginTransaction()
						s.AddCommitAllTransactionsOnExecute()

						' If this connector's sync state already holds a transaction, the check
						' fails. The catch then reads this mark as a message key. Clearing the
						' mark afterwards means later failures are rethrown unchanged.
						s.AddMark("EbicsConnectorParamsXML")
						Dim sWhere = "SELECT 1 " & " FROM [terpEbicsPaymentOrdersSyncStates] " & " WHERE EbicsPaymentOrderSyncState_ExternalConnector_ID=" & nEbicsExternalConnectorId & " AND NOT EbicsPaymentOrderSyncState_EbicsTransaction_ID IS NULL"
						s.AddCheck(CheckType.Empty, sWhere)
						s.AddMark("")

						' Records this transaction on the connector's sync state, which the check
						' above required to be free.
						s.AddSQL("UPDATE terpEbicsPaymentOrdersSyncStates SET EbicsPaymentOrderSyncState_EbicsTransaction_ID=@1 " & " WHERE EbicsPaymentOrderSyncState_ExternalConnector_ID=@2", nEbicsTransactionId, nEbicsExternalConnectorId)

						' Uses the client clock plus 15 seconds, formatted as an ODBC timestamp,
						' unlike the server-side GETDATE in OnSaveInternal.
						s.AddSQL("UPDATE terpJobEngineEntries SET JobEngineEntry_ScheduledDate= {ts '" & Date.Now.AddSeconds(15).ToString("yyyy-MM-dd HH:mm:ss") & "'} FROM terpJobEngineEntries WHERE JobEngineEntry_ProcessorCommand_ID IS NULL AND JobEngineEntry_ProcessorJob_ID=" & Constants.Connectivity.Objects.JobDefinitionEbicsSendOrder.Id)

						' The transaction begins, and commit-on-execute is set, before the check
						' and both updates, so all three run in one script.
						s.Execute()
					End Using
				Catch ex As PelriVexException
					' If the failed step set a mark, it becomes the localizable message key;
					' otherwise the original exception is rethrown.
					Dim sUserMessage As String = ex.Mark
					If (Not String.IsNullOrEmpty(sUserMessage)) Then
						Throw New Nortavex.LocalizableException(sUserMessage)
					End If
					Throw
				End Try
			End If
		End Sub

	End Class

End Namespace
