' Adds two actions to the search result grid of an overview of sales document lines. Opening a row
' opens the parent sales document for writing, tries to select the line in that document's item
' grid, and then opens the line itself. For users in one role, a context menu entry changes the
' tax code of all selected lines: every line is checked to be of one company and the product line
' type, a tax code is browsed with a filter for that company, and each line is updated and saved
' through its parent document. Failures are reported with the last document and line read, and the
' grid is then reloaded.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools

Namespace Sales.Documents
Public Class OverviewSalesDocumentItems
    Inherits BusinessItem

    ''' <summary>
    ''' The menu exists only for users in the given role; its key "ChangeTaxCode" is the one
    ''' OnMenuItemClick dispatches on.
    ''' </summary>
    Protected Overrides Sub OnCreate()

        MyBase.OnCreate()
        If Portal.User.IsInRole("819a0c28-d301-4ba4-a4cd-eb82ff23618a") Then
            Menus.Add("ChangeTaxCode", "ChangeTaxCode", "AdmTaxcode", "")
            ' Binds the entry to the context menu of the same grid ChangeLineTaxcode reads its
            ' selection from.
            AddMenuItemController("ChangeTaxCode", "TreeGridSearchResult", "Custom", MenuItemControllerType.ContextMenu)
        End If

    End Sub

    Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)

        ' Opening a row is fully handled here; Handled is set and the method returns, so the base
        ' handler never sees this event.
        If (e.Name = "MenuItem.OpenItem") Then
            e.Handled = True
            Dim salesDocumentId As Long = 0
            Dim salesDocumentBOID As Long = 0
            Dim salesDocumentItemId As Long = 0
            Dim salesDocumentItemBOID As Long = 0

            Dim tg As TreeGrid = CType(sender, TreeGrid)
            ' The four IDs come from columns of the grid's inner table at the selected row's
            ' index.
            Dim index As Integer = tg.GetRowIndex(tg.SelectedItemID)

            salesDocumentId = CLng(tg.InnerTable.GetValue(index, "SalesDocumentItem_SalesDocument_ID"))  'ID
            salesDocumentBOID = CLng(tg.InnerTable.GetValue(index, "SalesDocument_BOID"))
            salesDocumentItemId = CLng(tg.InnerTable.GetValue(index, "SalesDocumentItem_ID"))
            salesDocumentItemBOID = CLng(tg.InnerTable.GetValue(index, "SalesDocumentItem_BOID"))

            ' A zero document ID opens nothing, but the event still counts as handled.
            If salesDocumentId <> 0 Then
                Dim bi As BusinessItem = Portal.OpenItem(salesDocumentId, salesDocumentBOID, BusinessItem.OpenStyle.OpenForWrite)
                bi.Show()
                ' Any failure to find or select the item grid is swallowed, so the line below is
                ' still opened.
                Try
                    Dim actualItemTG As TreeGrid = CType(bi.Host.Control("TGSalesDocumentItems"), TreeGrid)
                    actualItemTG.SelectedItemID = salesDocumentItemId
                    actualItemTG.Refresh()
                Catch
                End Try
                ' The line is opened through the document item rather than the portal, so it opens
                ' within that document.
                Dim detailBi As BusinessItem = bi.OpenItem(salesDocumentItemId, salesDocumentItemBOID, BusinessItem.OpenStyle.OpenForWrite)
                detailBi.Show()
            End If
            Return
        End If
        MyBase.OnControlEvent(sender, e)
    End Sub

    Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As System.Windows.Forms.MouseButtons)
        ' The base handler runs first for every key; only "ChangeTaxCode" adds behaviour here.
        MyBase.OnMenuItemClick(Key, button)
        Select Case Key
            Case "ChangeTaxCode"
                ChangeLineTaxcode()

        End Select
    End Sub

    Protected Overridable Sub ChangeLineTaxcode()

        Dim message = Nothing
        Dim sdigt As TreeGrid = CType(Host.Control("TreeGridSearchResult"), TreeGrid)
        ' Declared outside the Try so the Catch can put the document number, document ID and line
        ' ID last read into its error message.
        Dim salesDocumentId As Long = Nothing
        Dim salesDocumentNumber As Integer = Nothing
        Dim salesDocumentItemId As Long = Nothing

        Try
            ' Get the IDs of the selected items
            Dim itemsTable As Table = sdigt.InnerTable
            ' A separate list of the selected IDs, so it can be sorted without touching the grid.
            Dim selectedIds As New List(Of Long)(sdigt.GetSelectedIDs)

            ' Zero means no company seen yet; rows with companies 5, 5, 7 pass the first two and
            ' throw on the third.
            Dim companyId = 0L
            ' Type ID of product sales lines; a selected line of any other type throws before
            ' anything is changed.
            Dim salesDocumentBOId As Long = Portal.GetItemIDbyGUID(OblaTec.BusinessSuite.SalesPurchaseBase.Documents.DocumentBase.GUID_SALES_LINE_PRODUCT)

            ' Validate all the item belong to the same company; it also allows to built the validation rule SQL.
            selectedIds.ForEach(Function(lineId1 As Long) As Object
                                    Dim rowIdx = itemsTable.GetRowIndex(lineId1, sdigt.IDColumn)
                                    salesDocumentId = CLng(itemsTable.GetValue(rowIdx, "SalesDocumentItem_SalesDocument_ID"))
                                    salesDocumentNumber = CInt(itemsTable.GetValue(rowIdx, "SalesDocument_Number"))
                                    salesDocumentItemId = lineId1
                                    Dim itemCompanyId As Long = CLng(itemsTable.GetValue(rowIdx, "SalesDocument_Company_ID"))
                                    If companyId = 0 Then
                                        companyId = itemCompanyId
                                    Else
                                        If companyId <> itemCompanyId Then
                                            Throw New ArgumentException(GetCaptionByKey("ChangeLineTaxCodeDifferentCompanies"))
                                        End If
                                    End If
                                    If CLng(itemsTable.GetValue(rowIdx, "SalesDocumentItem_BOID")) <> salesDocumentBOId Then Throw New ArgumentException(GetCaptionByKey("ChangeLineTaxCodeUnsupportedLineType"))

                                End Function)

            'sort by the line id (there still can be some odd lines, but this operation is very unlikely in the POS to update).
            selectedIds.Sort(Function(lineId1 As Long, lineId2 As Long)
                                 ' Orders the lines by parent document ID, so lines of one
                                 ' document are adjacent and each document is opened once;
                                 ' documents 12, 10, 12 become 10, 12, 12.
                                 Dim idx1 = itemsTable.GetRowIndex(lineId1, sdigt.IDColumn)
                                 Dim idx2 = itemsTable.GetRowIndex(lineId2, sdigt.IDColumn)
                                 Dim docId1 As Long = CLng(itemsTable.GetValue(idx1, "SalesDocumentItem_SalesDocument_ID"))
                                 Dim docId2 As Long = CLng(itemsTable.GetValue(idx2, "SalesDocumentItem_SalesDocument_ID"))
                                 Return docId1.CompareTo(docId2)
                             End Function)

            Dim itemInfo = Portal.ConfigurationInfo.BusinessObjectInfos(OblaTec.BusinessSuite.SalesPurchaseBase.Documents.DocumentBase.GUID_SALES_LINE_PRODUCT).PropertyInfos("SalesDocumentItem_Taxcode_ID")
            Dim validationRule As String = itemInfo.ValidationRuleSQL
            ' Puts the company ID into the tax code rule so the browse offers only that company's
            ' tax codes.
            validationRule = validationRule.Replace("[{Parent.SalesDocument_Company_ID}]", companyId.ToString)

            Dim secondaryButton As New MessageBoxButton
            Dim selectedTaxcodeId = Browse(itemInfo.BrowseGUID, 0, validationRule, Nothing, secondaryButton)
            ' A secondary button press cancels; Exit Try skips all updates, still runs the Finally
            ' and the refresh below.
            If (secondaryButton <> Nothing) Then Exit Try

            Application.Hourglass()
            ' Start the document item control
            Dim salesDocument As BusinessItem = Nothing
            Try
                ' Go through all rows:
                For Each salesDocumentItemId In selectedIds
                    ' The loop reuses the outer salesDocumentItemId, so an error message names the
                    ' line being processed.
                    Dim rowIdx = itemsTable.GetRowIndex(salesDocumentItemId, sdigt.IDColumn)
                    salesDocumentId = CLng(itemsTable.GetValue(rowIdx, "SalesDocumentItem_SalesDocument_ID"))
                    salesDocumentNumber = CInt(itemsTable.GetValue(rowIdx, "SalesDocument_Number"))
                    ' When the document ID changes, the previous document is closed before the
                    ' next one is opened.
                    If salesDocument Is Nothing OrElse salesDocument.ID <> salesDocumentId Then
                        'close/save previous sales document:
                        If Not salesDocument Is Nothing Then salesDocument.Close()
                        'start a new one:
                        salesDocument = Portal.CurrentInstance.OpenItem(salesDocumentId, BusinessItem.OpenStyle.OpenForWrite, Nothing)
                    End If

                    Dim line As BusinessItem = salesDocument.OpenItem(salesDocumentItemId, BusinessItem.OpenStyle.OpenForWrite, Nothing)
                    Try
                        line.Properties("SalesDocumentItem_Taxcode_ID").Value = selectedTaxcodeId
                        line.SaveAndClose()
                    Finally
                        ' If SaveAndClose throws, the line is closed here and the exception leaves
                        ' the loop; earlier lines have already gone through SaveAndClose.
                        If Not line Is Nothing AndAlso Not line.IsClosed Then line.Close()
                    End Try
                Next
            Finally
                ' Closes the last opened document, after normal completion or an error.
                If Not salesDocument Is Nothing AndAlso Not salesDocument.IsClosed Then salesDocument.Close()
            End Try
        Catch exc As Exception
            message = GetCaptionByKey("ChangeLineTaxCodeFailed")
            ' Caption placeholders {0} to {3} take document number, document ID, line ID and the
            ' exception text, in that order.
            message = String.Format(message, salesDocumentNumber, salesDocumentId, salesDocumentItemId, exc.Message)
            MsgBox(message, "Error", MessageBoxStyle.Critical, MessageBoxButtonStyle.OKOnly, Nothing, "")
            Portal.Trace.Log(exc, message, Me)
        Finally
            Application.EndHourglass()
        End Try

        ' Reloads the grid after success, cancel or failure, so it shows the changed tax codes.
        sdigt.RefreshData()

    End Sub

End Class
End Namespace
