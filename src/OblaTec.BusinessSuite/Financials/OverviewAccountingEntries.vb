' Handles events from the search result grid of the accounting entries overview. Opening a row
' shows the financial document behind the selected entry, and a refresh appends account balances
' to the account filter captions. When an account filter is active, balances are added to the
' checked account filter captions only if exactly one company filter is also checked. Each event
' is then passed on to the base class.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports Nortavex.Business.Financials
Imports Nortavex.Business
Imports Nortavex.Business.Constants
Imports OblaTec.BW2Browser.Extensibility
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Controls

Namespace Financials
	Public Class OverviewAccountingEntries
		Inherits BusinessSuite.BusinessSuiteBase
		Protected Overrides Sub OnControlEvent(ByVal sender As Forms.Control, ByVal e As Forms.ControlEventArg)
			If sender.Name = "TreeGridSearchResult" Then
				If e.Name = "MenuItem.OpenItem" OrElse TypeOf (e) Is Controls.TreeGrid.DoubleClickRow Then
					Dim resultTable As Table = CType(sender, Controls.TreeGrid).InnerTable
					' The document ID is read from the grid's inner table column for the entry's
					' parent financial document, so the whole document opens rather than the
					' single entry.
					Dim bi As BusinessItem = OpenItem(CLng(resultTable.GetValue("FinancialDocumentItem_FinancialDocument_ID")), Nothing, Nothing)
                    Try
                        bi.Show()
                        ' Only for items of this one business object does the opened form's entry
                        ' grid take over the sender's selected item ID and refresh, so the same
                        ' entry stays selected there. Any failure while showing or selecting is
                        ' caught and ignored.
                        If bi.BusinessObject.GUID = "cea78745-81f2-4dc7-af41-b307bb5b34bf" Then
                            Dim targetGrid As Controls.TreeGrid = CType(bi.Host.Control("TGAccountingEntries"), Controls.TreeGrid)
                            targetGrid.SelectedItemID = CType(sender, Controls.TreeGrid).SelectedItemID
                            targetGrid.Refresh()
                        End If
                    Catch ex As Exception
                    End Try

					resultTable = Nothing
					' Marking the event handled does not skip the base call at the end of the
					' method.
					e.Handled = True
				ElseIf e.Name = "RefreshingData" Then
					' Special handling when account filter is used. We want to add info regarding history data for that account/bank
					Dim accountMenus As List(Of MenuItem) = New List(Of MenuItem)
					Dim companyMenus As List(Of MenuItem) = New List(Of MenuItem)

					' Check which filters that are active
					Dim tg As Controls.TreeGrid = CType(sender, Controls.TreeGrid)
					' Only checked menu items in visible filter cells count, sorted by their
					' caption key into account filters and company filters.
					For i As Integer = 0 To tg.FilterToolbar.CellCount - 1
						Dim cell As ToolBarCell = tg.FilterToolbar.Cell(i)
						If cell IsNot Nothing AndAlso cell.Visible Then
							For Each menu As MenuItem In cell.GetChildren()
								If menu IsNot Nothing AndAlso menu.Checked Then
									If menu.CaptionKey = "FinancialDocumentItem_FinancialAccount_ID" Then
										accountMenus.Add(menu)
									ElseIf menu.CaptionKey = "FinancialDocumentItem_Company_ID" Then
										companyMenus.Add(menu)
									End If
								End If
							Next
						End If
					Next

					' Special handling only for single select
					If accountMenus.Count > 0 AndAlso companyMenus.Count = 1 Then
						' Retrieve company & account
						Dim companyID As Int64 = 0
						Try
							' The company ID comes from the ExtKey of the SimpleSQLFilter stored
							' under "FilterData". For example, an ExtKey of "42" gives 42. An
							' empty key, a failed cast or a failed parse leaves companyID at 0,
							' which skips loading balances.
							Dim val As String = (CType(companyMenus(0).CustomData("FilterData"), OblaTec.BW2Browser.BusinessObjects.SimpleSQLFilter)).ExtKey

							If Not String.IsNullOrEmpty(val) Then
								companyID = Int64.Parse(val)
							End If
						Catch ex As Exception
							Portal.Trace.Log(ex, "Failed to retrieve company from the filter settings to use for balance evaluation", Me)
						End Try

						' Load data
						If companyID <> 0 Then
							For Each accountMenu As Tools.MenuItem In accountMenus
								Try
									Dim val As String = (CType(accountMenu.CustomData("FilterData"), OblaTec.BW2Browser.BusinessObjects.SimpleSQLFilter)).ExtKey

									If Not String.IsNullOrEmpty(val) Then
										' Each account is handled in its own Try, so one bad
										' filter is logged and the loop moves on to the next
										' account.
										Dim accountID As Int64 = Int64.Parse(val)

										' Calculate sum where BookYear is null, i.e. "current budget" and all values regardless of BookYear set!
										Dim total As Decimal = FinancialsBase.GetFinancialAccountBalance(companyID, accountID, Date.MinValue)
										' The balance is appended to the visible caption with two
										' decimals. For example, a total of 1234.5 turns "Bank"
										' into "Bank (1234.50)".
										accountMenu.CurrentCaption &= " (" & total.ToString("0.00") & ")"
									End If
								Catch ex As Exception
									Portal.Trace.Log(ex, "Failed to retrieve financial account balance for the account filter in transactions view", Me)
								End Try
							Next
						End If
					End If
				End If
			End If

			MyBase.OnControlEvent(sender, e)
		End Sub
	End Class
End Namespace
