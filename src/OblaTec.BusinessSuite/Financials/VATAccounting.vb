' Runs a VAT accounting period close. The user chooses an up-to date and companies and previews
' pending VAT entries in a grid. The menu action then creates one VAT transfer per selected
' company and links the eligible VAT entry items to it. The action asks for confirmation, with a
' different prompt for dates that are not quarter ends. It refuses a date already used for any
' selected company. Otherwise it hides the form, runs the work as a background process and closes
' the form afterwards. All inserts and updates are queued into one DB script within a transaction
' and executed in a single step at the end.
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BusinessSuite.Financials
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BusinessSuite.EControls
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Global
Imports Nortavex.BW2Client.Extensions

Namespace Financials
    Public Class VATAccounting
		Inherits FinancialsBase

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

			Menus.Add("VATAccounting", "VATAccounting", "money5", "")

			Dim upPr = Properties.Add("Runtime_UpToDate", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, True, PropertyInfo.ContentType.ctNormal, 0)

			' Defaults to the end of the previous calendar quarter. A day in May gives 31 March of
			' the same year; a day in February gives 31 December of the previous year.
			Dim y As Integer = DateTime.Today.Year
			Dim m As Integer = 0
			Dim d As Integer = 0
			Select Case DateTime.Today.Month
				Case 1, 2, 3
					y -= 1
					m = 12
					d = 31
				Case 4, 5, 6
					m = 3
					d = 31
				Case 7, 8, 9
					m = 6
					d = 30
				Case 10, 11, 12
					m = 9
					d = 30
			End Select

			Dim DtmStart = New Date(y, m, d)
			upPr.Value = DtmStart
        End Sub

		Protected Overrides Sub OnLayout()
		    MyBase.OnLayout()
			' The preview depends on the up-to date, so it is refreshed on layout and on each date
			' change.
			UpdatePreview()
		End Sub

		Protected Overrides Sub OnFillToolBar()
			MyBase.OnFillToolBar()
			Host.Toolbar.Add(Menus("VATAccounting"), True, 0)
		End Sub


		Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
			MyBase.OnPropertyChanged(sender, OldValue)

			Select Case sender.Name
				Case "Runtime_UpToDate"
					UpdatePreview()
			End Select
		End Sub


		Protected Overrides Sub OnMenuItemClick(Key As String, Button As System.Windows.Forms.MouseButtons)
			MyBase.OnMenuItemClick(Key, Button)
			Select Case Key
				Case "VATAccounting"

					Dim Answer As MessageBoxButton

					' The question text differs for non-quarter-end dates, but either answer path
					' continues identically.
					If IsUsualDate() = True Then
						Answer = MsgBox("VATAccountingStart", "Prime", MessageBoxStyle.Question, MessageBoxButtonStyle.YesNo)
					Else
						Answer = MsgBox("VATAccountingUnusualDate", "Prime", MessageBoxStyle.Question, MessageBoxButtonStyle.YesNo)
					End If


					If Answer = MessageBoxButton.Yes Then

				        Dim tgCompanies As TreeGrid = DirectCast(Host.Control("TGCompanies"), TreeGrid)
						Dim compIDs() as Long = tgCompanies.GetSelectedIDs()
						' With no companies selected, the action ends silently.
						If compIDs.Length = 0 Then Exit Sub
						Dim compIDstring = TextConverter.Join(compIDs, ",")

						Dim sql As String
						sql = "SELECT COUNT(*) FROM terpFinancialTransfers"
						sql &= " WHERE FinancialTransfer_BOID=" & Portal.GetItemIDbyGUID("d5b8e2c5-bd4b-4551-9d70-15b9e986cb28")
						sql &= " AND FinancialTransfer_Date=" & BusinessProperty.GetTimeStamp(CDate(Properties("Runtime_UpToDate").Value), DateFormat.ShortDate)
						sql &= " AND FinancialTransfer_Company_ID IN (" & compIDstring & ")"

						' A single existing transfer of this type on the same date for any
						' selected company blocks the whole run.
						If CInt(GetSQLValue(sql)) = 0 Then ' neue periode, keine doubletten anzunehmen

							Dim tg As TreeGrid = DirectCast(Host.Control("TGAccountingEntries"), TreeGrid)
							' The preview grid's row count becomes the progress total; it is read
							' while the form is still shown.
							Dim totalTGCount As Integer = tg.InnerTable.RowCount

							Hide()
							Try
								CreateVATAccountings(compIDs, totalTGCount)
							Finally
								' The form closes whether or not CreateVATAccountings throws.
								Close()
							End Try


						Else
							MsgBox("VATAccountingDateAlreadyUsed", "Prime")
						End If

					End If


			End Select

		End Sub

		''' <summary>
		''' Checks only day and month against the four quarter ends; the year is ignored.
		''' </summary>
		Private Function IsUsualDate() As Boolean
			Dim d As DateTime = Properties("Runtime_UpToDate").Value
			Dim m As Integer = d.Month
			Dim t As Integer = d.Day

			If t = 31 AndAlso m = 3 Then
				Return True
			ElseIf t = 30 AndAlso m = 6 Then
				Return True
			ElseIf t = 30 AndAlso m = 9 Then
				Return True
			ElseIf t = 31 AndAlso m = 12 Then
				Return True
			Else
				Return False
			End If
		End Function

		Private Sub UpdatePreview()
			' Refreshes only while visible; otherwise the grid is left untouched.
			If Visible Then
			    
			    Dim tgVatEntries As TreeGrid = DirectCast(Host.Control("TGAccountingEntries"), TreeGrid)
				tgVatEntries.RefreshData()
			End If
		End Sub

		Private Sub CreateVATAccountings(compIDs() As Long, total As Integer)
			Me.ExecuteAsBackgroundProcess(New BackgroundProcessSettings() With
									   {
										   .Title = GetCaptionByKey("VATAccountingProcess"),
										   .IsAllowCancel = False,
										   .KeepOpenOptions = BackgroundProcessKeepOpenOptions.KeepOpenCompleted
									   },
									   Sub(backgroundProcess)

				backgroundProcess.OnProgressChanged(New Nortavex.ProgressEventArgs(0, total))

				Try
					Using tr = Portal.CreateDBScript

						' Commands are only queued here. Nothing reaches the database until
						' tr.Execute, and then everything runs inside this one transaction.
						tr.AddBeginTransaction()
						tr.AddCommitAllTransactionsOnExecute()

						Dim FinanicalDocumentItemsVATEntries As Long = Portal.GetItemIDbyGUID("acc41bc9-0b5a-4739-89ff-66e7de425825")
						Dim UpToDate As Date = Properties("Runtime_UpToDate").Value
						Dim UpToDateString = BusinessProperty.GetTimeStamp(UpToDate, DateFormat.ShortDate)
						Dim StatusInitialDimID As Long = Portal.GetItemIDbyGUID("430af064-8fd8-41da-8d73-d327af625986")

						Dim progress As Integer = 0

						For Each s In compIDs

							' The transfer is saved into the script, not the database. Its ID is
							' supplied later by ResolveID through the item GUID in the UPDATE
							' below.
							Dim VATAccountingTransfer As BusinessItem = CreateItem("d5b8e2c5-bd4b-4551-9d70-15b9e986cb28", False)
							VATAccountingTransfer.Properties("FinancialTransfer_Company_ID").Value = s
							VATAccountingTransfer.Properties("FinancialTransfer_Date").Value = UpToDate
							VATAccountingTransfer.SaveAndCloseToDBScript(tr, False)

							' Selects VAT entry items for this company that are not yet linked and
							' carry a tax code. Their documents must be non-provisional, in
							' initial status, dated on or before the up-to date and inside the
							' accounting period.
							Dim SQL_Cat As String = ""
							SQL_Cat &= "SELECT FinancialDocumentItem_ID FROM terpFinancialDocumentsItems"
							SQL_Cat &= " INNER JOIN terpFinancialDocuments ON FinancialDocumentItem_FinancialDocument_ID=FinancialDocument_ID"
							SQL_Cat &= " WHERE FinancialDocumentItem_BOID=" & FinanicalDocumentItemsVATEntries
							SQL_Cat &= " AND FinancialDocument_Provisional=0"
							SQL_Cat &= " AND FinancialDocumentItem_FinancialTransfer_ID IS NULL"
							SQL_Cat &= " AND FinancialDocumentItem_Taxcode_ID IS NOT NULL"
							SQL_Cat &= " AND FinancialDocument_Company_ID=" & s
							SQL_Cat &= " AND FinancialDocument_Date <=" & UpToDateString
							SQL_Cat &= " AND FinancialDocument_Status_Dimension_ID=" & StatusInitialDimID
							SQL_Cat &= " AND [{SQLTemplate.FinancialDocument.WhereInAccountingPeriod}]"

							Dim table As OblaTec.BW2Browser.Tools.Table = GetTable(SQL_Cat)

							For j As Integer = 0 To table.RowCount - 1
								Dim FinanicalDocumentItemID As Long = table.GetValue(j, "FinancialDocumentItem_ID")
								' Each item is locked, checked and updated at execution time. The
								' check therefore evaluates current data rather than the earlier
								' read, and the item is unlocked afterward.
								tr.AddLockItem(FinanicalDocumentItemID, FinanicalDocumentItemsVATEntries)

								tr.AddMark("CHECK")
								tr.AddCheck(CheckType.Empty, "SELECT FinancialDocumentItem_ID FROM terpFinancialDocumentsItems WHERE FinancialDocumentItem_FinancialTransfer_ID IS NULL AND FinancialDocumentItem_ID=" & FinanicalDocumentItemID)
								tr.AddMark("")

								tr.AddSQL("UPDATE terpFinancialDocumentsItems SET FinancialDocumentItem_FinancialTransfer_ID=" & ResolveID.GetResolverString(tr, VATAccountingTransfer.GUID) & " WHERE FinancialDocumentItem_ID=" & FinanicalDocumentItemID)
								tr.AddUnlockItem(FinanicalDocumentItemID, FinanicalDocumentItemsVATEntries)

								' The script timeout grows by 50 per queued item, so large runs
								' get proportionally more time.
								tr.Timeout += 50

								progress += 1
								' Queueing fills the first half of the progress bar; for example,
								' 30 of 60 items gives 0.25.
								backgroundProcess.OnProgressChanged(New Nortavex.ProgressEventArgs(progress / total / 2R, String.Empty))
							Next
						Next
						' Execute

						backgroundProcess.SetProgressText(GetCaptionByKey("DBScriptUpdateDatabase"))
						' All transfers and item links are applied here in a single execution.
						tr.Execute()

						backgroundProcess.SetProgressPercent(100)
						backgroundProcess.SetStatusInfo(GetCaptionByKey("Finished"))
						backgroundProcess.SetProgressText(String.Empty)
					End Using
				Catch ex As Exception
					' Any failure is rethrown with a localized prefix, keeping the original
					' exception as the inner exception.
					Throw New Exception(GetCaptionByKey("VATAccountingProcessError") & ": " & ex.Message, ex)
				End Try
			End Sub)
		End Sub

	End Class
End Namespace
