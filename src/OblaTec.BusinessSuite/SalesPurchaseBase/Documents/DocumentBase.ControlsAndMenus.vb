' Connects a sales or purchase document's grids, context menus and menu commands to saving and
' read-only handling. Save and lock events call SetReadOnly. OnControlEvent builds row context
' menus, recalculates WBS codes and sums, saves the document before a line is opened or added, and
' limits drag and drop so that lines can only be nested under subtotal lines. OnMenuItemClick runs
' the commands those menus raise, batching database changes into one transactional script where it
' can. The open-line counter and the edit-status properties decide when the document's read-only
' state is refreshed.
Imports System.ComponentModel
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Controls.TreeGrid
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports OblaTec.BusinessSuite.Reports
Imports Nortavex.Accounts.Search
Imports Nortavex.Business
Imports Nortavex.Business.Constants.Finance.Objects
Imports OblaTec.BusinessSuite.Purchase
Imports OblaTec.BusinessSuite.Sales
Imports Nortavex.Common.Payments
Imports OblaTec.BusinessSuite.Services
Imports OblaTec.BW2Browser.BusinessObjects.BusinessItem

Namespace SalesPurchaseBase.Documents

	Partial Public MustInherit Class DocumentBase
		Inherits BusinessSuiteBase

#Region "Fields"

#End Region

#Region "Event Handlers"

		''' <summary>
		''' Refreshes the read-only state after every save, since a save can change the edit status.
		''' </summary>
		Private Sub DocumentBase_AfterSave(ByVal sender As BusinessItem) Handles Me.AfterSave
			SetReadOnly()
		End Sub

		Private Sub DocumentBase_ItemUnlocked(ByVal ItemID As Long, ByVal boi As Infos.BusinessObjectInfo) Handles m_App.ItemUnlocked
			' Only reacts once the document has an ID, and only to lock changes for that same ID.
			If ID <> 0 AndAlso ItemID = ID Then
				SetReadOnly()
			End If
		End Sub

		Private Sub DocumentBase_ItemLocked(ByVal ItemID As Long, ByVal boi As Infos.BusinessObjectInfo) Handles m_App.ItemLocked
			If ID <> 0 AndAlso ItemID = ID Then
				SetReadOnly()
			End If
		End Sub

#End Region

#Region "Protected Methods"

		Protected Overrides Sub OnControlEvent(ByVal sender As Forms.Control, ByVal e As Forms.ControlEventArg)
			Call MyBase.OnControlEvent(sender, e)
			Select Case sender.Name
				Case "TGBilledServices"
					If TypeOf e Is OnShowContextMenu Then
						Dim tg As TreeGrid = DirectCast(sender, TreeGrid)
						'First: remove other
						tg.RowContextMenu = Nothing

						Dim e2 As OnShowContextMenu = DirectCast(e, OnShowContextMenu)
						If e2.RowIndex >= 0 AndAlso e2.ColumnIndex >= 0 Then
							Dim cm As New MenuBar
							' The menu item is registered in Menus once under its key and reused
							' on later right-clicks.
							If Not Menus.KeyExists("MarkServiceAsNotBilled") Then
								Menus.Add("MarkServiceAsNotBilled", "MarkServiceAsNotBilled", "services_remove", "")
							End If
							cm.Add(Me.Menus("MarkServiceAsNotBilled"))
							'Set menubar
							tg.RowContextMenu = cm
						End If
						Return
					End If
				Case "TGCreditorsCharged"
					If TypeOf e Is OnShowContextMenu Then
						Dim tg As TreeGrid = DirectCast(sender, TreeGrid)
						'First: remove other
						tg.RowContextMenu = Nothing

						Dim e2 As OnShowContextMenu = DirectCast(e, OnShowContextMenu)
						If e2.RowIndex >= 0 AndAlso e2.ColumnIndex >= 0 Then
							Dim cm As New MenuBar
							If Not Menus.KeyExists("MarkCreditorAsNotCharged") Then
								Menus.Add("MarkCreditorAsNotCharged", "MarkCreditorAsNotCharged", "financials5", "")
							End If
							cm.Add(Me.Menus("MarkCreditorAsNotCharged"))
							'Set menubar
							tg.RowContextMenu = cm
						End If
						Return
					End If
				' The same handling applies to the prefixed document-items grid and to the
				' positions grid.
				Case $"TG{m_Prefix}DocumentItems", "TGPositions"
					Dim tg As TreeGrid = DirectCast(sender, TreeGrid)

					Select Case e.Name
						Case "RefreshingWBSCode"
							Dim t As Table = tg.InnerTable
							If t.Columns.Exists("BW2WBSCode") Then
								Dim ht As New HierarchicalTableTool(tg, t)
								' Renumbers WBS codes from the root (level 0, empty parent code)
								' through the hierarchy tool. Sales documents also roll up amount
								' and weight columns.
								UpdateWBSCode(Portal, ht, 0, "", tg.InnerTable, Prefix)
								If IsSalesPrefix Then
									For i As Integer = 0 To t.Columns.Count - 1
										Dim cName As String = t.Columns.Column(i).Name
										' Matches every column whose name contains
										' "DocumentItem_Amount", plus the prefixed weight column.
										If cName.IndexOf("DocumentItem_Amount") > -1 OrElse cName = Prefix & "DocumentItem_Weight" Then
											UpdateSums(ht, Prefix, 0, cName)
											For j As Integer = 0 To ht.Table.RowCount - 1
												Dim v As Decimal = CDec(ht.GetValue(j, cName))
												' Each rolled-up value is written back to the grid's
												' inner table by looking up the row's ID, not by its
												' position j.
												Dim row_idx As Integer = t.GetRowIndex(CLng(ht.GetValue(j, tg.IDColumn)), tg.IDColumn)
												t.SetValue(row_idx, cName, v)
											Next
										End If
									Next
								End If
							End If

							e.Handled = True
						'Eventually catch save events for rows
						Case "MenuItem.OpenItem"
							'test if item saved
							Try
								' Saves an editable document before a line is opened. A failed
								' save marks the event handled, so the line is not opened.
								If [ReadOnly] = False Then Save()
							Catch ex As BW2DataException
								OnDataException(ex)
								e.Handled = True
								Return
							Catch ex As Exception
								e.Handled = True
								MsgBox(ex.Message)
								Return
							End Try
						Case "MenuItem.NewItem"
							'test if item saved
							Dim newItemBoGuid As String = ""
							' Takes the business object GUID from the drop-down's selected entry,
							' or from the grid's default when the button is not a drop-down.
							Dim item = sender.MenuItem("NewItem")
							If TypeOf item Is Tools.DropDownButtonMenuItem Then
								Dim ddi As Tools.DropDownButtonMenuItem = item
								If ddi.SelectedItem IsNot Nothing Then
									newItemBoGuid = ddi.SelectedItem.Key
								End If
							Else
								newItemBoGuid = DirectCast(sender, TreeGrid).DefaultBusinessObjectGUID
							End If

							' Adding a line needs a saved document. If the save fails, the event
							' is marked handled and no line is created.
							If TrySaveOnNewItem() = False Then
								e.Handled = True
								Return
							End If

							'es soll bei Zwischensumme ein Pagebreak eingefügt werden. darum aufsplitten
							'pagebreak und spezialartikel nach dem das item gezeigt wird in item-menu
							'auswählen
							If newItemBoGuid = GUID_PURCHASE_LINE_PAGEBREAK Then
								' A page-break line is created and saved straight away without an
								' editor. The drop-down is then reset to the product line, and
								' errors during that reset are ignored.
								tg.NewItem(Portal.ConfigurationInfo.BusinessObjectInfos(newItemBoGuid)).SaveAndClose()
								e.Handled = True

								Try
									Dim ddi As Tools.DropDownButtonMenuItem = DirectCast(item, Tools.DropDownButtonMenuItem)
									Dim defItem As Tools.MenuItem = ddi.GetDropDownItem(GUID_PURCHASE_LINE_PRODUCT)
									If defItem IsNot Nothing Then
										ddi.SelectedItem = defItem
										ddi.ButtonItem = defItem
									End If
								Catch
									'do nothing
								End Try
							End If
					End Select

					If TypeOf e Is DragEnter Then
						Dim evt As DragEnter = DirectCast(e, DragEnter)
						Dim tBOID As Long = evt.DropTarget_BOID

						' Rejects a drop after, or as last child of, any target that is not a
						' purchase or sales subtotal line, so only subtotals can take children.
						If tBOID <> Portal.ConfigurationInfo.BusinessObjectInfos(GUID_PURCHASE_LINE_SUBTOTAL).ID _
						AndAlso tBOID <> Portal.ConfigurationInfo.BusinessObjectInfos(GUID_SALES_LINE_SUBTOTAL).ID _
						AndAlso (evt.DropIntention = DropIntention.DropAsLastChild OrElse evt.DropIntention = DropIntention.DropAfter) Then
							evt.DropEffect = System.Windows.Forms.DragDropEffects.None
							evt.Handled = True
						End If
						Return
					ElseIf TypeOf e Is DragDropEvent Then
						Dim evt As DragDropEvent = DirectCast(e, DragDropEvent)
						Dim tBOID As Long = evt.DropTarget_BOID
						If tBOID <> Portal.ConfigurationInfo.BusinessObjectInfos(GUID_PURCHASE_LINE_SUBTOTAL).ID _
						AndAlso tBOID <> Portal.ConfigurationInfo.BusinessObjectInfos(GUID_SALES_LINE_SUBTOTAL).ID _
						AndAlso (evt.DropIntention = DropIntention.DropAsLastChild OrElse evt.DropIntention = DropIntention.DropAfter) Then
							evt.DropAllowed = False
							evt.Handled = True
						ElseIf tBOID = Portal.ConfigurationInfo.BusinessObjectInfos(GUID_PURCHASE_LINE_SUBTOTAL).ID _
						OrElse tBOID = Portal.ConfigurationInfo.BusinessObjectInfos(GUID_SALES_LINE_SUBTOTAL).ID Then
							evt.DropIntention = DropIntention.DropAsLastChild
						End If
						Return
					End If
			End Select

		End Sub

		Protected Overridable Function TrySaveOnNewItem() As Boolean
			' Returns False when Save reports failure or throws. Data exceptions go to
			' OnDataException, and other errors show a critical message box.
			Try
				If Not Save() Then Return False
			Catch ex As BW2DataException
				OnDataException(ex)
				Return False
			Catch ex As Exception
				MsgBox(GetCaptionByKey("BW2CouldNotSaveItem") + vbNewLine + ex.Message, "Prime", Forms.MessageBoxStyle.Critical, Forms.MessageBoxButtonStyle.OKOnly, Nothing, "Cancel")
				Return False
			End Try
			Return True
		End Function

		Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As System.Windows.Forms.MouseButtons)
			Call MyBase.OnMenuItemClick(Key, button)
			Select Case Key
				Case "MarkServiceAsNotBilled"
					Try
						Dim etn As Long()
						' GetSelectedIDs fills etn alongside the IDs, and both arrays are passed
						' on when the services are opened.
						Dim sids As Long() = DirectCast(Host.Control("TGBilledServices"), TreeGrid).GetSelectedIDs(etn)
						Dim sbis As BusinessItem() = Portal.OpenItems(sids, etn)
						Try
							Using dbs As Database.DBScript = Portal.CreateDBScript
								dbs.AddBeginTransaction()
								dbs.AddCommitAllTransactionsOnExecute()
								' Every selected service loses its sales-document link and status.
								' Prices are recalculated only when its currency differs from the
								' project currency. All saves go into one script that commits once
								' on Execute.
								For Each s In sbis
									Dim service As ServiceBase = DirectCast(s, ServiceBase)
									service.Properties("Service_SalesDocument_ID").ManagedValue = Nothing
									service.Properties("Service_Status_Dimension_ID").ManagedValue = Nothing
									If service.CurrencyID <> service.ProjectCurrencyID Then
										service.RefreshPrizeAndCost()
									End If
									service.SaveAndCloseToDBScript(dbs)
								Next
								dbs.Execute()
							End Using
						Finally
							' Closes any service still open, including when the script fails
							' partway.
							If sbis IsNot Nothing Then
								For i As Integer = 0 To sbis.Length - 1
									If sbis(i) IsNot Nothing AndAlso sbis(i).IsClosed = False Then sbis(i).Close()
								Next
							End If
						End Try
					Catch ex As BW2Exception
						MsgBox(ex.Message, "Prime")
					End Try
				Case "MarkCreditorAsNotCharged"
					Try
						Dim etn As Long()
						Dim cids As Long() = DirectCast(Host.Control("TGCreditorsCharged"), TreeGrid).GetSelectedIDs(etn)
						Using dbs As Database.DBScript = Portal.CreateDBScript
						dbs.AddBeginTransaction()
						dbs.AddCommitAllTransactionsOnExecute()
						For i As Integer = 0 To cids.GetUpperBound(0)
							' Clears the sales-document link on each selected purchase document
							' with direct SQL. The same script also queues an update server event
							' for that ID and its etn entry.
							dbs.AddSQL("UPDATE terpPurchaseDocuments SET PurchaseDocument_SalesDocument_ID=NULL WHERE PurchaseDocument_ID=" & cids(i))
							Portal.PostServerEvent(dbs, ServerEventEnum.UpdateEvent, cids(i), etn(i), Portal.User.ID, Long.MaxValue)
						Next
						dbs.Execute()
						End Using
					Catch ex As BW2Exception
						MsgBox(ex.Message, "Prime")
					End Try
				Case "AddDocumentItems"
					' A document with ID 0 is saved first. If Save returns False or raises a data
					' exception, no items are added.
					If ID = 0 Then
						Try
							If Not Save() Then Return
						Catch ex As BW2DataException
							OnDataException(ex)
							Return
						End Try
					End If
					AddDocumentItems()
				Case "SetTargetDeliveryDate"
					Dim treeGridName As String = Nothing
					' Sales documents use the sales items grid, and all other documents use the
					' positions grid.
					If Me.IsSalesPrefix Then
						treeGridName = "TGSalesDocumentItems"
					Else
						treeGridName = "TGPositions"
					End If
					Dim ids As Long() = DirectCast(Host.Control(treeGridName), TreeGrid).GetSelectedIDs()
					If ids.Length > 0 Then
						Dim ddb As BusinessItem = Nothing
						Try
							Dim itemId As Long = ids(0)
							Dim defaultValue As Date = Properties(Prefix & "Document_TargetDeliveryDate").Value
							' Sets the dialog's starting date to the document's target delivery
							' date, or to today if that date has passed. For example, a date of
							' last month starts at today.
							If defaultValue < Date.Today Then
								defaultValue = Date.Today
							End If
							Dim targetDeliveryDate As Date = OblaTec.BW2Browser.Application.InputDate(Me, "PurchaseDocumentItem_TargetDeliveryDate", defaultValue)
							' Date.MinValue from the input dialog counts as a cancel, so nothing
							' is changed.
							If targetDeliveryDate <> Date.MinValue Then
								' Each selected item is opened, given the chosen date, saved and
								' closed one at a time.
								For Each itemId In ids
									ddb = OpenItem(itemId)
									ddb.Properties(Prefix & "DocumentItem_TargetDeliveryDate").ManagedValue = targetDeliveryDate
									ddb.SaveAndClose()
								Next
							End If
						Catch ex As Exception
							Portal.CurrentInstance.Trace.Log(ex)
							MsgBox(ex.Message, "Prime")
						Finally
							' Closes the item that was open when an exception stopped the loop.
							If ddb IsNot Nothing AndAlso ddb.IsClosed = False Then ddb.Close()
						End Try
					End If
			End Select
		End Sub

		''' <summary>
		''' Default for derived documents is False; overrides can return True.
		''' </summary>
		Protected Overridable Function TargetDateEditableAfterRelease() As Boolean
			Return False
		End Function

		''' <summary>
		''' Does nothing here; derived documents may override it.
		''' </summary>
		Protected Overridable Sub SetDocumentDelivered(ByVal value As Boolean)
		End Sub

		Protected Function CurrencyFitsPaymentMethod() As Boolean
			Try
				' With no payment detail set there is nothing to check, so any currency fits.
				If Properties(m_Prefix & "Document_AccountPaymentDetail_ID").IsEmpty Then
					Return True
				End If
				Dim currencyID As Int64 = CLng(Properties(m_Prefix & "Document_Currency_ID").Value)
				Dim currencyCode As String = Nortavex.ContainerFactory.GetItem(Of ICurrencyCalculator)().GetCurrency(currencyID).Code.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
				Dim paymentDetailID As Int64 = 0
				' A ResolveID value is not looked up, which leaves paymentDetailID at 0.
				If TypeOf Properties(m_Prefix & "Document_AccountPaymentDetail_ID").Value IsNot ResolveID Then
					paymentDetailID = Portal.GetItemBOID(Properties(m_Prefix & "Document_AccountPaymentDetail_ID").ValueAsInt64)
				End If
				' SEPA payment details accept only euro. For example, "chf" becomes "CHF" and
				' returns False, while "eur" returns True. Any exception also returns False.
				If paymentDetailID = PaymentDetailSepa.Id Then
					Return currencyCode.Equals("EUR")
				End If
				Return True
			Catch ex As Exception
				Return False
			End Try
		End Function

		Public Overridable Function GetDefaultReportID() As Long
			Try
				' A report ID of 0, or a value that cannot be converted, gives 0.
				If CLng(Properties($"{Prefix}Document_Report_ID").Value) <> 0 Then
					Return CLng(Properties(Prefix & "Document_Report_ID").Value)
				End If
			Catch
				' do nothing
			End Try
			Return 0
		End Function

		<CallableAction(CallableActionMode.None)>
		Public Sub PrintDefaultReport()
			Dim reportID As Long = GetDefaultReportID()
			' A non-zero Long converts to True, so an ID of 0 prints nothing.
			If reportID Then
				Using ree As New ReportEngine(Me, reportID)
					ree.PrintReport()
				End Using
			End If
		End Sub

		<CallableAction(CallableActionMode.None)>
		Public Sub PreviewDefaultReport()
			Dim reportID As Long = GetDefaultReportID()
			' Same as PrintDefaultReport, but shows a preview instead of printing.
			If reportID Then
				Using ree As New ReportEngine(Me, reportID)
					ree.ShowReport()
				End Using
			End If
		End Sub

		<CallableAction(CallableActionMode.None)>
		Public Sub ShowCopyDocumentsWizard()
			' Copies the document using the account, project and price-recalculation choice from
			' the wizard, but only if the wizard ends with OK.
			Dim w As CopyDocumentsWizard = DirectCast(CreateItem("9424cb8c-85f0-4e53-b8b4-b9b4b8b899bd"), CopyDocumentsWizard)

			If w.ShowDialog = BW2DialogResult.OK Then
				Try
					CopyDocument(Me.BusinessObject.GUID, w.AccountId, w.ProjectId, w.RecalculatePrices)
				Catch ex As PelriVexException
					' Shows the exception's Mark when it is a non-empty string that
					' Portal.Translation contains, and otherwise shows the message.
					If ex.Mark IsNot Nothing AndAlso Not String.IsNullOrEmpty(CStr(ex.Mark)) AndAlso Portal.Translation.ContainsTranslation(CStr(ex.Mark)) Then
						MsgBox(CStr(ex.Mark))
					Else
						MsgBox(ex.Message)
					End If
				Catch ex As Exception
					MsgBox(ex.Message)
				End Try
			End If
		End Sub

#End Region

#Region "Properties"

		Protected ReadOnly Property DocumentReadOnly As Boolean
			Get
				Select Case CLng(Properties(Prefix & "Document_Edit_Status_Dimension_ID").Value)

					' These three statuses fall through with no Return, so the property gives its
					' default, False. Every other status is read-only.
					Case DocumentEditStatus.ID.Editing, DocumentEditStatus.ID.Checking, DocumentEditStatus.ID.Delivering
					Case Else
						Return True
				End Select
			End Get
		End Property

		Protected ReadOnly Property DocumentItemsReadOnly As Boolean
			Get
				Select Case CLng(Properties(Prefix & "Document_Edit_Status_Dimension_ID").Value)
					' Lines can be edited only while the document is in Editing. Delivering, like
					' every other status, is read-only.
					Case DocumentEditStatus.ID.Editing
						Return False
					Case DocumentEditStatus.ID.Delivering
						Return True
					Case Else
						Return True
				End Select
			End Get
		End Property

		Public Sub OpenLinesIncrement()
			Dim b As Boolean = False
			' The counter changes under a lock on the document. SetReadOnly runs when the first
			' line opens (0 to 1).
			SyncLock Me
				m_OpenLines += 1
				If m_OpenLines = 1 Then
					b = True
				End If
			End SyncLock
			If m_OpenLines = 0 Then b = True
			If b Then SetReadOnly()
		End Sub

		Public Sub OpenLinesDecrement()
			Dim b As Boolean = False
			SyncLock Me
				' The read-only state is refreshed again when the last open line closes (1 to 0).
				m_OpenLines -= 1
				If m_OpenLines = 0 Then
					b = True
				End If
			End SyncLock
			If m_OpenLines = 0 Then b = True
			If b Then SetReadOnly()
		End Sub

#End Region

	End Class

End Namespace
