' Adds two stock-reservation menu items to a sales packing-slip overview and offers them as the
' row context menu of the TG_SalesDocumentItems grid. The menu is built each time a context menu
' is requested on a non-link area while the grid has rows. Clicks on menu items are passed to the
' base class.
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools

Namespace Warehouse
Public Class OverviewSalesOrdersPackingSlip
    Inherits OblaTec.BusinessSuite.BusinessSuiteBase

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        ' The captions here are literal text, not caption keys. Both items use the StockReceipt
        ' icon.
        Me.Menus.Add("AutoResStockItems", "Material autom. reservieren", "StockReceipt")
        Me.Menus.Add("ReserveStockItems", "Material reservieren (Browse FiFo)", "StockReceipt")
    End Sub
    Protected Overrides Sub OnControlEvent(ByVal sender As Control, ByVal e As ControlEventArg)
        MyBase.OnControlEvent(sender, e)

        ' The event is matched by both grid name and event type before the cast below, so other
        ' grids and events fall through untouched.
        If sender.Name = "TG_SalesDocumentItems" AndAlso TypeOf e Is TreeGrid.OnShowContextMenu Then
            With CType(e, TreeGrid.OnShowContextMenu)
                ' Link cells and an empty grid keep whatever context menu the grid would otherwise
                ' show.
                If Not .IsLink AndAlso CType(sender, TreeGrid).InnerTable.RowCount > 0 Then
                    Dim menu As New MenuBar()
                    menu.Add(Menus("AutoResStockItems"))
                    menu.Add(Menus("ReserveStockItems"))
                    CType(sender, TreeGrid).RowContextMenu = menu
                    ' The event is marked handled only after the grid's RowContextMenu has been
                    ' replaced with the new menu.
                    e.Handled = True
                End If
            End With
        End If
    End Sub
    Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As System.Windows.Forms.MouseButtons)
        MyBase.OnMenuItemClick(Key, button)

        Select Case Key
            Case "AddOrderReceive"
        End Select
    End Sub

End Class
End Namespace
