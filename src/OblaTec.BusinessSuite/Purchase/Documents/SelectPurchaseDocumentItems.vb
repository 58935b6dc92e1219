' A form for picking purchase document lines and copying them into the parent purchase invoice as
' new items placed under a drop target. OnCreate defines the menu entry and the runtime
' properties, and OnLayout puts that entry on the grid toolbar. Clicking the entry copies the
' selected lines and closes the form. All new items and the invoice amount refresh go into one
' DBScript run in a single transaction, and errors are logged and shown to the user instead of
' being raised.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BusinessSuite.Financials
Imports OblaTec.BusinessSuite.Sales
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports NortaVex.Business.Erp
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents.Items
Imports OblaTec.BusinessSuite.SalesPurchaseBase
Imports NortaVex.Business

Namespace Purchase.Documents
    Public Class SelectPurchaseDocumentItems
        Inherits BusinessSuiteBase

        Public Sub New()
            MyBase.New()
        End Sub

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            Menus.Add("AddDocumentItemsToInvoice", "AddDocumentItemsToInvoice", "services_checked", "")
            ' Of these runtime properties, only the drop target ID, node order and step are read
            ' in this class.
            Properties.Add("Runtime_Account_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("Runtime_PurchaseDocument_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("Runtime_Currency_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("Runtime_DropTarget_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
            ' New items get node orders just above this value, which defaults to 0.
            Properties.Add("Runtime_DropTarget_NodeOrder", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal, 0).Value = 0
            ' This is the gap between consecutive new items, 0.001 by default.
            Properties.Add("Runtime_DropTarget_NodeOrderStep", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal, 0).Value = 0.001
        End Sub

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()

            ' Create the menu & toolbar controls
            Dim DocumentsTG As OblaTec.BW2Browser.Controls.TreeGrid = Host.Control("TGPurchaseDocumentItems")
            ' The menu button goes into a new cell on the items grid's toolbar.
            Dim toolbarCell As Integer = DocumentsTG.ToolBar.AddCell(False)
            DocumentsTG.ToolBar.Add(Menus("AddDocumentItemsToInvoice"), True, toolbarCell)
        End Sub


        Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As Windows.Forms.MouseButtons)
            MyBase.OnMenuItemClick(Key, button)
            Select Case Key
                Case "AddDocumentItemsToInvoice"
                    AddDocumentItemsToInvoice()
                    ' The form closes even after a failed copy, because AddDocumentItemsToInvoice
                    ' handles its own exceptions.
                    Me.Close()
            End Select
        End Sub

        Private Sub AddDocumentItemsToInvoice()
            Try
                Dim Parents() As Long
                ' GetSelectedIDs fills Parents through its ByRef argument. Both arrays are passed
                ' to OpenItems to load the selected lines.
                Dim SelectedID() As Long = DirectCast(Host.Control("TGPurchaseDocumentItems"), OblaTec.BW2Browser.Controls.TreeGrid).GetSelectedIDs(Parents)
                Dim SelectedBIs() As OblaTec.BW2Browser.BusinessObjects.BusinessItem = Portal.OpenItems(SelectedID, Parents)

                Dim targetPurchaseInvoice As Invoice = Me.Parent
                ' The parent must be an invoice that is already saved (ID not 0). This exception
                ' is caught below and shown as a message.
                If targetPurchaseInvoice Is Nothing OrElse targetPurchaseInvoice.ID = 0 Then Throw New InvalidOperationException("Invoice should be saved before the purchase order lines can be copied to the invoice")

                Dim dropTargetNodeOrder As Decimal = CDec(Properties("Runtime_DropTarget_NodeOrder").Value)
                Dim dropTargetNodeStep As Decimal = CDec(Properties("Runtime_DropTarget_NodeOrderStep").Value)

                Using dbs = Portal.CreateDBScript()
                    dbs.AddBeginTransaction()
                    dbs.AddCommitAllTransactionsOnExecute()

                    For i As Integer = 0 To SelectedBIs.GetUpperBound(0)
                        Dim ItemNew As DocumentItemBase
                        ItemNew = DirectCast(targetPurchaseInvoice.CreateDocumentItem(), DocumentItemBase)
                        ' Totals are not refreshed per item; a single RefreshAmounts call after
                        ' the loop covers all of them.
                        ItemNew.DoNotRefreshTotals = True

                        ' Explicit pricing is switched on before the price, discount and other
                        ' fields are copied from the source line.
                        ItemNew.Properties("PurchaseDocumentItem_ExplicitPrizing").ManagedValue = True

                        ItemNew.Properties("PurchaseDocumentItem_Product_ID").ManagedValue = SelectedBIs(i).Properties("PurchaseDocumentItem_Product_ID").Value
                        ItemNew.Properties("PurchaseDocumentItem_ProductVariant_ID").ManagedValue = SelectedBIs(i).Properties("PurchaseDocumentItem_ProductVariant_ID").Value
                        ItemNew.Properties("PurchaseDocumentItem_PrizeDimension").ManagedValue = SelectedBIs(i).Properties("PurchaseDocumentItem_PrizeDimension").Value
                        ItemNew.Properties("PurchaseDocumentItem_Quantity").ManagedValue = SelectedBIs(i).Properties("PurchaseDocumentItem_Quantity").Value
                        ItemNew.Properties("PurchaseDocumentItem_Unit_ID").ManagedValue = SelectedBIs(i).Properties("PurchaseDocumentItem_Unit_ID").Value
                        ItemNew.Properties("PurchaseDocumentItem_Prize").ManagedValue = SelectedBIs(i).Properties("PurchaseDocumentItem_Prize").Value
                        ItemNew.Properties("PurchaseDocumentItem_DiscountPercent").ManagedValue = SelectedBIs(i).Properties("PurchaseDocumentItem_DiscountPercent").Value
                        ItemNew.Properties("PurchaseDocumentItem_Taxcode_ID").ManagedValue = SelectedBIs(i).Properties("PurchaseDocumentItem_Taxcode_ID").Value
                        ItemNew.Properties("PurchaseDocumentItem_FinancialAccount_ID").ManagedValue = SelectedBIs(i).Properties("PurchaseDocumentItem_FinancialAccount_ID").Value
                        ItemNew.Properties("PurchaseDocumentItem_Description").ManagedValue = SelectedBIs(i).Properties("PurchaseDocumentItem_Description").Value
                        ItemNew.Properties("PurchaseDocumentItem_Name").ManagedValue = SelectedBIs(i).Properties("PurchaseDocumentItem_Name").Value
                        ItemNew.Properties("PurchaseDocumentItem_Name2").ManagedValue = SelectedBIs(i).Properties("PurchaseDocumentItem_Name2").Value
                        ' The line at index i gets NodeOrder + (i + 1) * step. For example, with
                        ' NodeOrder 5 and step 0.001, three lines get 5.001, 5.002 and 5.003.
                        ItemNew.Properties("PurchaseDocumentItem_NodeOrder").ManagedValue = dropTargetNodeOrder + (i + 1) * dropTargetNodeStep
                        ' Every new item gets the drop target as its parent item.
                        ItemNew.Properties("PurchaseDocumentItem_Parent_PurchaseDocumentItem_ID").ManagedValue = Properties("Runtime_DropTarget_ID").Value


                        ItemNew.Properties("PurchaseDocumentItem_Flag_Dimension_ID").ManagedValue = SelectedBIs(i).Properties("PurchaseDocumentItem_Flag_Dimension_ID").Value
                        ItemNew.Properties("PurchaseDocumentItem_Priority_Dimension_ID").ManagedValue = SelectedBIs(i).Properties("PurchaseDocumentItem_Priority_Dimension_ID").Value

                        ' Saving only adds statements to the script; nothing is written until
                        ' Execute.
                        ItemNew.SaveAndCloseToDBScript(dbs)
                    Next

                    ' This is added after all the items, so the amount refresh runs after their
                    ' statements in the same transaction.
                    Invoice.RefreshAmounts(dbs, "Purchase", targetPurchaseInvoice.ID.ToString())

                    ' Runs the script and commits the transaction. If no lines were selected, the
                    ' loop is skipped and only the amount refresh runs.
                    dbs.Execute()
                End Using

            Catch ex As Exception
                ' Errors are logged and shown in a message box, not raised, so the menu handler
                ' goes on to close the form.
                Portal.Trace.Log(ex, Me)
                MsgBox(ex.Message)
            End Try
        End Sub
    End Class
End Namespace
