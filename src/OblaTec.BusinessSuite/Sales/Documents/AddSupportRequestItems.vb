' Lets the user choose a support case and move its delivery-note lines and services into the
' parent invoice. Changing the case refreshes both grids. The transfer button on the items grid
' calls TransferItems, which marks the selected rows, saves and reopens the invoice, and converts
' the case's default delivery note lines into it within one database script. After a transfer both
' grids are refreshed and the form closes once neither has rows left. The drop-target node order
' is moved past the inserted lines.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BusinessSuite.SalesPurchaseBase
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents

Namespace Sales.Documents
    Public Class AddSupportRequestItems
        Inherits AddServices

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Replaces the base project selector with a required case selector. OnSyncUIState reacts
        ''' when Runtime_Case_ID changes, and TransferItems reads it to find the source delivery
        ''' note.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            Menus.Add("TransferItems", "TransferItems", "additem")
            Dim prop As BusinessProperty = Properties.Add("Runtime_Case_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID)
            prop.BrowseGUID = Nortavex.Business.Constants.CustomerServices.Objects.SupportRequest.Guid
            prop.RequiresValue = True
            Properties.Remove("Runtime_Project_ID")
        End Sub

        ''' <summary>
        ''' Each grid gets a new toolbar cell with one menu: SaveService goes above TreeGrid1 and
        ''' TransferItems above the items grid whose selection it transfers.
        ''' </summary>
        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()
            ' create new cell
            Dim c As TreeGrid = CType(Host.Control("TreeGrid1"), TreeGrid)
            Dim cellIndex As Integer = c.ToolBar.AddCell(False)
            c.ToolBar.Add(Menus("SaveService"), True, cellIndex)

            c = CType(Host.Control("TGSalesDocumentItems"), TreeGrid)
            cellIndex = c.ToolBar.AddCell(False)
            c.ToolBar.Add(Menus("TransferItems"), True, cellIndex)
        End Sub

        ''' <summary>
        ''' The base is not called, so this override puts only Close and a separator on the host
        ''' toolbar.
        ''' </summary>
        Protected Overrides Sub AddMenuItemsToToolBar()
            Host.ToolBar.Add(Menus("Close"), True, 0)
            Host.ToolBar.AddSeparator()
        End Sub

        ''' <summary>
        ''' The base handler runs first for every key. If TransferItems throws, the close check is
        ''' skipped.
        ''' </summary>
        Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As MouseButtons)
            MyBase.OnMenuItemClick(Key, button)
            If Key = "TransferItems" Then
                TransferItems()
                If ShouldBeClosedAfterTransfer() Then
                    Close()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Product and variant controls are enabled only when the accounting detail ID matches one
        ''' fixed item; otherwise the product is cleared. When the controls are enabled and no
        ''' product is set, a product GUID from a registry entry supplies the default. An empty
        ''' entry leaves the product unset.
        ''' </summary>
        Protected Overrides Sub UpdateProductControls()
            Dim bWithProduct As Boolean = CLng(Properties("Runtime_AccountingDetail_ID").Value) = Portal.GetItemIDbyGUID("2264047d-71fe-44e3-a445-0dc3fb7da253")
            If Host IsNot Nothing Then
                Dim ctrlProduct As Forms.Control = Host.Control("ICProduct")
                If ctrlProduct IsNot Nothing Then ctrlProduct.Enabled = bWithProduct
                Dim ctrlProductVariant As Forms.Control = Host.Control("ICProductVariant")
                If ctrlProductVariant IsNot Nothing Then ctrlProductVariant.Enabled = bWithProduct
            End If
            If bWithProduct = False Then
                Properties("Runtime_Product_ID").Value = Nothing
            Else
                If Properties("Runtime_Product_ID").Value Is Nothing Then
                    Dim productKey As String = Portal.RegistryEntry("84d2eb3f-58bc-4a4c-837d-d854d1439758")
                    If Not String.IsNullOrEmpty(productKey) Then
                        Try
                            Dim productID As Int64 = Portal.GetItemIDbyGUID(productKey)
                            Properties("Runtime_Product_ID").Value = productID
                        Catch ex As Exception
                            ' wrong guid in registry = do nothing
                        End Try
                    End If
                End If
            End If
        End Sub

        Protected Overrides Sub OnSyncUIState(ByVal reason As OblaTec.BW2Browser.BusinessObjects.BusinessProperty)
            MyBase.OnSyncUIState(reason)
            ' Only a change of the case reloads both grids; other property changes leave their
            ' rows as they are.
            If Not reason Is Nothing AndAlso reason.Name = "Runtime_Case_ID" Then
                CType(Host.Control("TGSalesDocumentItems"), TreeGrid).RefreshData()
                CType(Host.Control("TreeGrid1"), TreeGrid).RefreshData()
            End If
        End Sub

        ''' <summary>
        ''' Refreshes both grids and returns True only when both are empty, so the form closes once
        ''' nothing is left to transfer.
        ''' </summary>
        Protected Overrides Function ShouldBeClosedAfterTransfer() As Boolean
            Dim rowsTranferred As Integer = 1
            Dim tgItems As TreeGrid = CType(Host.Control("TGSalesDocumentItems"), TreeGrid)
            tgItems.RefreshData()
            Dim allTransfered As Boolean = rowsTranferred AndAlso tgItems.InnerTable.RowCount = 0

            Dim tgServices As TreeGrid = CType(Host.Control("TreeGrid1"), TreeGrid)
            tgServices.RefreshData()
            allTransfered = allTransfered AndAlso tgServices.InnerTable.RowCount = 0
            Return allTransfered
        End Function

        ''' <summary>
        ''' Marks the rows in the grid table, saves and reopens the invoice, then converts the lines
        ''' in one script transaction. Only the selected IDs are passed on, but quantities are
        ''' collected for every row.
        ''' </summary>
        Private Sub TransferItems()
            Dim tgItems As TreeGrid = CType(Host.Control("TGSalesDocumentItems"), TreeGrid)
            Dim itemTable As Tools.Table = tgItems.InnerTable
            Dim selectedLines As Long() = tgItems.GetSelectedIDs()
            ' The checked-status column is created on demand so every row can carry a status
            ' before the table goes to CheckSelectedLines.
            If Not itemTable.Columns.Exists("SalesDocumentItem_Checked") Then
                itemTable.Columns.Add("SalesDocumentItem_Checked", BW2Global.DataTypeEnum.tBoolean).ValueFormat = ""
            End If
            ' Keyed by item ID for every row, selected or not. A duplicate ID makes Dictionary.Add
            ' throw.
            Dim dicQuantities As New Dictionary(Of Long, Decimal)
            Dim invoice As SalesPurchaseBase.Documents.DocumentBase
            For row As Integer = 0 To itemTable.RowCount - 1
                Dim tiID As Int64 = CLng(itemTable.GetValue(row, "SalesDocumentItem_ID"))
                If selectedLines.Contains(tiID) Then 'checked
                    itemTable.SetValue(row, "SalesDocumentItem_Checked", SalesPurchaseBase.Documents.ProcessTo_Base.ProcessToItemCheckedStatus.Checked)
                Else
                    itemTable.SetValue(row, "SalesDocumentItem_Checked", SalesPurchaseBase.Documents.ProcessTo_Base.ProcessToItemCheckedStatus.NotChecked)
                End If
                Dim quantity As Decimal = CDec(itemTable.GetValue(row, "SalesDocumentItem_Quantity"))
                dicQuantities.Add(tiID, quantity)
            Next
            ProcessTo_Invoice.CheckSelectedLines(Nortavex.Business.Constants.Sales.Objects.Invoice.Guid, itemTable, SalesPurchaseDocuments.DocumentCode(Nortavex.Business.Constants.Sales.Objects.SupportRequestDeliveryNote.Guid))
            ' The invoice is saved and unlocked first so that it can be reopened by ID below with
            ' its current state. Failures up to here propagate to the caller. Failures inside the
            ' following Try are logged and then propagate to the caller as well.
            If Not Parent.SaveAndUnlock() Then
                Throw New BW2CancelledException("Failed to save and unlock invoice")
            End If
            ' Reopened by the parent's ID as an invoice, so the conversion works on the saved
            ' state. The Finally below closes this instance.
            invoice = CType(Portal.OpenItem(Parent.ID, Nortavex.Business.Constants.Sales.Objects.Invoice.Id), SalesPurchaseBase.Documents.DocumentBase)
            Try
                Dim startOrder As Decimal = CDec(Properties("Runtime_DropTarget_NodeOrder").Value)
                Dim orderStep As Decimal = CDec(Properties("Runtime_DropTarget_NodeOrderStep").Value)
                Dim conversion As New SalesDocumentToExistingDocumentConversionBase(Application, Portal, Nortavex.Business.Constants.Sales.Objects.SupportRequestDeliveryNote.Guid, _
                            Nortavex.Business.Constants.Sales.Objects.Invoice.Guid, invoice, startOrder, orderStep)
                Dim caseId As Long = CLng(Properties("Runtime_Case_ID").Value)
                Dim caseDeliveryNoteDefault As Long = CLng(GetSQLValue("SELECT Case_DeliveryNote_SalesDocument_ID FROM terpCases WHERE Case_ID=" & caseId))
                Dim sourceDocuments As Long() = New Long() {caseDeliveryNoteDefault}
                Dim lines As List(Of Long) = selectedLines.ToList()
                Using script As DBScript = Portal.CreateDBScript()
                    script.AddBeginTransaction()
                    script.AddCommitAllTransactionsOnExecute()
                    ' A transfer of more than 100 lines runs on the server, and 30000 is added to
                    ' the script timeout.
                    If lines IsNot Nothing AndAlso lines.Count > 100 Then
                        script.ExecuteOnServer = True
                        script.Timeout += 30000
                    End If
                    ' For a saved invoice, the script first selects its existing item IDs under a
                    ' name built from its GUID and registers that GUID under a BW2ItemSaveGuid
                    ' key.
                    If invoice.ID <> 0 Then
                        script.AddSelect(invoice.GUID & "_Items", "SELECT Item_ID FROM tbw2Items WHERE Item_Guid='" & invoice.GUID & "'")
                        script.Item("BW2ItemSaveGuid." & invoice.GUID) = invoice.GUID
                    End If
                    conversion.ConvertDocumentsToDbs(sourceDocuments, lines, dicQuantities, script)
                    ' The case update event is queued in the same script before Execute runs.
                    Portal.PostServerEvent(script, BW2Global.ServerEventEnum.UpdateEvent, caseId, _
                                            Portal.GetItemBOID(caseId), Portal.User.ID, Long.MaxValue, "", "")
                    script.Execute()
                End Using
                ' Moves the insertion point past the transferred lines: start 10, step 5 and 3
                ' lines give 25.
                Properties("Runtime_DropTarget_NodeOrder").Value = startOrder + (lines.Count - 1 + 1) * orderStep
            Catch ex As Exception
                Portal.Trace.Log(ex, Me)
                Throw
            Finally
                ' Runs on success and on failure, so the reopened invoice is closed when
                ' TransferItems ends.
                BusinessItem.CloseItemIfOpen(invoice)
            End Try
        End Sub

    End Class
End Namespace
