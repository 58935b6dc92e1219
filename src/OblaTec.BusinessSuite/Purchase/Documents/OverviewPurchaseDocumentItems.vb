' Lets a user open a purchase document from a grid of its items and jump to the selected item. On
' "MenuItem.OpenItem" it reads four IDs from the selected grid row. It then opens and shows the
' document, tries to select the item in the document's positions grid, and opens the item itself.
' Every other event goes to the base handler.
Namespace Purchase.Documents
''' <summary>OverviewPurchaseDocumentItems</summary>
Public Class OverviewPurchaseDocumentItems
    Inherits BusinessSuiteBase

#Region " Public Methods "
#End Region

#Region " Private Methods "
#End Region

#Region " Protected Methods "
#Region " internal use only "

    Protected Overrides Sub OnControlEvent(sender As BW2Browser.Forms.Control, e As BW2Browser.Forms.ControlEventArg)
        If e.Name = "MenuItem.OpenItem" Then
            ' The event is marked handled before the IDs are checked, so it stays handled even
            ' when no document is opened.
            e.Handled = True
            Dim PurchaseID As Long = 0
            Dim PurchaseBOID As Long = 0
            Dim PurchaseItemID As Long = 0
            Dim PurchaseItemBOID As Long = 0
            ' This assumes the sender is a TreeGrid; CType throws if it is not.
            Dim TG As BW2Browser.Controls.TreeGrid = CType(sender, BW2Browser.Controls.TreeGrid)
            Dim RowIndex As Integer = TG.GetRowIndex(TG.SelectedItemID)
            PurchaseID = TG.InnerTable.GetValue(Of Long)(RowIndex, "PurchaseDocumentItem_PurchaseDocument_ID")
            PurchaseBOID = TG.InnerTable.GetValue(Of Long)(RowIndex, "PurchaseDocument_BOID")
            PurchaseItemID = TG.InnerTable.GetValue(Of Long)(RowIndex, "PurchaseDocumentItem_ID")
            PurchaseItemBOID = TG.InnerTable.GetValue(Of Long)(RowIndex, "PurchaseDocumentItem_BOID")
            ' A zero document ID skips the opening and falls through to the base handler.
            If PurchaseID <> 0 Then
                Dim BI As BW2Browser.BusinessObjects.BusinessItem = Portal.OpenItem(PurchaseID, PurchaseBOID, BW2Browser.BusinessObjects.BusinessItem.OpenStyle.Normal)
                BI.Show()
                ' Any exception while finding or selecting the row in "TGPositions" is swallowed,
                ' so the item below still opens.
                Try
                    Dim T As BW2Browser.Controls.TreeGrid = CType(BI.Host.Control("TGPositions"), BW2Browser.Controls.TreeGrid)
                    T.SelectedItemID = PurchaseItemID
                    T.Refresh()
                Catch
                End Try
                ' The item is opened through the document's BusinessItem, not through Portal.
                Dim AI As BW2Browser.BusinessObjects.BusinessItem = BI.OpenItem(PurchaseItemID, PurchaseItemBOID, BW2Browser.BusinessObjects.BusinessItem.OpenStyle.Normal)
                AI.Show()
                ' Exiting here keeps the base handler from seeing an event that has already been
                ' dealt with.
                Exit Sub
            End If
        End If
        MyBase.OnControlEvent(sender, e)
    End Sub
#End Region
#End Region

End Class
End Namespace
