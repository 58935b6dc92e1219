' Switches a batch of sales documents to a new currency and rate, rewriting their items and
' totals. One query first checks that all documents share a single currency, company and edit
' status, and that this status is in process. Each document is then opened for write, and its
' header, selected item types and refreshed amounts are written through one transaction-wrapped DB
' script before the next document is handled. Progress is reported after each document, and
' cancellation is checked only between documents.
Imports System.Diagnostics
Imports System.Threading
Imports OblaTec.BusinessSuite.SalesPurchaseBase
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents.Items
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.Diagnostics.Extensions
Imports BusinessLogic = Nortavex.Business

Namespace Sales.Documents

	Public Class ContractCurrencyChange

		Protected Shared ts As TraceSource = New TraceSource("Business.Logistics")

		Protected ReadOnly Property Portal As Portal
			Get
				Return OblaTec.BW2Browser.Portal.CurrentInstance
			End Get
		End Property

		Public Sub ChangeCurrency(ByVal ids As IEnumerable(Of Long), ByVal newCurrencyID As Long, ByVal newCurrencyRate As Decimal, ByVal cancellationToken As CancellationToken, ByVal progressChange As Action(Of Nortavex.ProgressEventArgs))
			' A zero currency id or a zero rate is rejected before any document is read.
			If newCurrencyID = 0 Then
				Throw New ArgumentException("Currency is not defined")
			End If

			If newCurrencyRate = 0 Then
				Throw New ArgumentException("Currency rate is not defined")
			End If

			If ids.Any() Then
				' GROUP BY yields one row per distinct currency/company/status combination, so
				' more than one row means the selection is mixed and the whole batch is refused.
				Dim validAndCurrencyQuery As String = "SELECT SalesDocument_Currency_ID, SalesDocument_Edit_Status_Dimension_ID, SalesDocument_Company_ID FROM terpSalesDocuments WHERE SalesDocument_ID IN (" & String.Join(",", ids) & ") GROUP BY SalesDocument_Currency_ID, SalesDocument_Company_ID, SalesDocument_Edit_Status_Dimension_ID"
				Dim validAndCurrencyTable As Table = Portal.GetTableNoCacheUpdate(validAndCurrencyQuery)

				If validAndCurrencyTable.RowCount > 1 Then
					Throw New BusinessObjects.BW2CancelledException("ChangeCurrencyDocumentsCurrencyOrStatusMismatch")
				End If

				If CLng(validAndCurrencyTable.GetValue("SalesDocument_Edit_Status_Dimension_ID")) <> BusinessLogic.Constants.Sales.Dimensions.EditStatusInProcess.Id Then
					Throw New BusinessObjects.BW2CancelledException("ChangeCurrencyDocumentNotEditable")
				End If

				' Read from the single row shared by all documents; it later decides whether item
				' prices are recalculated.
				Dim currentCurrencyId As Long = CLng(validAndCurrencyTable.GetValue("SalesDocument_Currency_ID"))

				Dim progressCounter As Integer = 0

				For Each id In ids

					Dim document As DocumentBase = CType(Portal.OpenItem(id, BusinessItem.OpenStyle.OpenForWrite), DocumentBase)
					Dim currentContractNumber As Integer = CInt(document.Properties("SalesDocument_Number").Value)
					Try
						document.Properties("SalesDocument_Currency_ID").ManagedValue = newCurrencyID
						document.Properties("SalesDocument_Input_CurrencyRate").ManagedValue = newCurrencyRate
						Dim selectQuery As String = "SELECT SalesDocumentItem_ID, SalesDocumentItem_BOID FROM terpSalesDocumentsItems WHERE SalesDocumentItem_SalesDocument_ID = " & document.ID & " AND SalesDocumentItem_BOID IN (" & Portal.GetItemIDbyGUID("2302b62e-6a2e-4d5c-b2de-599054c823e8") & ", " & Portal.GetItemIDbyGUID("d4dff730-df13-4574-a6c3-d61c80693d06") & ", " & Portal.GetItemIDbyGUID("02828481-72fe-4fc4-b90c-e6c9b03adcac") & ")"
						Dim table As Table = Portal.GetTableNoCacheUpdate(selectQuery)
						Using dbs As DBScript = Portal.CreateDBScript()
							dbs.AddBeginTransaction()
							dbs.AddCommitAllTransactionsOnExecute()
							' Header amounts are not pushed into the items here; each item updates
							' its own amounts in the loop below.
							document.SuppressDocumentItemCurrencyAmountUpdate = True
							document.SaveToDBScript(dbs, False)
							For table_idx As Integer = 0 To table.RowCount - 1
								Dim itemId As Long = CLng(table.GetValue(table_idx, "SalesDocumentItem_ID"))
								Dim boId As Long = CLng(table.GetValue(table_idx, "SalesDocumentItem_BOID"))
								Dim documentItem As DocumentItemBase = Nothing
								Try
									documentItem = DirectCast(document.OpenItem(itemId, boId, BusinessItem.OpenStyle.OpenForWrite), DocumentItemBase)
									' Prices and discounts are reset only for items of the first
									' listed type and only when the currency really changes; a
									' rate-only change just recalculates amounts.
									If newCurrencyID <> currentCurrencyId AndAlso boId = Portal.GetItemIDbyGUID("2302b62e-6a2e-4d5c-b2de-599054c823e8") Then
										DirectCast(documentItem, SalesPurchaseBase.Documents.Items.ProductBase).SetPrizeAndDiscount(True)
									End If
									documentItem.UpdateCurrencyAmounts()
									' Totals are refreshed once for the whole document by
									' RefreshAmounts rather than after each item.
									documentItem.DoNotRefreshTotals = True
									documentItem.SaveAndCloseToDBScript(dbs, False)
								Finally
									If documentItem IsNot Nothing AndAlso Not documentItem.IsClosed Then
										documentItem.Close()
									End If
								End Try
							Next

							DocumentBase.RefreshAmounts(dbs, "Sales", document.ID.ToString())
							document.CloseToDBScript(dbs)
							' Nothing reaches the database until Execute, so the header, items and
							' totals of one document commit together.
							dbs.Execute()
						End Using
					Catch ex As Exception
						' The error is logged with the contract number and rethrown, so documents
						' already executed stay changed and the remaining ones are not processed.
						ts.Error(ex, "Failed to update currency for contract [{0}]", currentContractNumber)
						Throw
					Finally
						If document IsNot Nothing AndAlso Not document.IsClosed Then
							document.Close()
						End If
					End Try
					progressCounter += 1
					progressChange(New Nortavex.ProgressEventArgs(progressCounter, ids.Count, String.Empty))
					' Checked after the document is written and progress is reported, so
					' cancellation stops the run between documents, not inside one.
					If cancellationToken.IsCancellationRequested Then
						Return
					End If
				Next
			End If
		End Sub

	End Class

End Namespace
