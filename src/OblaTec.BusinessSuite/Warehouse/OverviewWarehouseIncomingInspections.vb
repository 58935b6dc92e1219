' Drives an incoming-goods grid where received stock rows are edited inline or changed in bulk
' with a warehouse place or a batch number. Each context-menu request rebuilds the menu state.
' Both bulk commands are enabled only when all selected rows share one product variant and that
' variant's flag allows the field. The place command also gets a drop-down of up to five recently
' used places, rebuilt only when the product variant or company site changes. Menu clicks use a
' key such as "SetWarehousePlace:<id>", or fall back to a browse dialog or an input box. All
' selected rows are then opened for writing, changed and saved in one call. Cell edits are blocked
' for columns the row's product variant does not manage.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Database
Imports System.Windows.Forms

Namespace Warehouse
    Public Class OverviewWarehouseIncomingInspections
        Inherits OblaTec.BusinessSuite.BusinessSuiteBase

        ''' <summary>
        ''' Product variant and company site for which the place drop-down was last built; 0 forces
        ''' a rebuild on the next context menu.
        ''' </summary>
        Private lastPVID As Long = 0
        Private lastCSID As Long = 0

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            Menus.Add("SetWarehousePlace", "SetWarehousePlace", "warehouseplaceitem_setplace", "")
            Menus.Add("SetChargeNumber", "SetChargeNumber", "LogWarehouseSetLot", "")

            Menus.Add("PurchaseOrders", "WebOrders", "purchaseadd", "")

            ' This entry is the only one offered when the grid asks which new items can be created
            ' (see QueryNewItemMember in OnControlEvent).
            Menus.Add("d2fd71e9-0b3c-4034-be4f-813c62e54ca8", "BusinessObject_d2fd71e9-0b3c-4034-be4f-813c62e54ca8", "Wareneingang", "")

            ' Both bulk commands are bound to the search grid's context menu with the
            ' HideIfDisabled flag; UpdateContextMenuItems sets the Enabled values these entries
            ' depend on.
            AddMenuItemController("SetWarehousePlace", "TreeGridSearchResult", "Custom", BusinessItem.MenuItemControllerType.HideIfDisabled + BusinessItem.MenuItemControllerType.None + BusinessItem.MenuItemControllerType.ContextMenu)
            AddMenuItemController("SetChargeNumber", "TreeGridSearchResult", "Custom", BusinessItem.MenuItemControllerType.HideIfDisabled + BusinessItem.MenuItemControllerType.None + BusinessItem.MenuItemControllerType.ContextMenu)
        End Sub

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()
            Dim tg As TreeGrid
            Dim b As Integer

            tg = Host.Control("TreeGridSearchResult")
            ' AlwaysOpen inline editing is why the BeforeEditCell handler below is needed to keep
            ' unmanaged columns from being edited.
            tg.InlineEditingMethod = TreeGrid.EditingMethod.AlwaysOpen
            b = tg.ToolBar.AddCell(False)
            ' The purchase-order command sits in its own new toolbar cell; the index returned by
            ' AddCell places it there.
            tg.ToolBar.Add(Menus("PurchaseOrders"), True, b)
        End Sub

        Protected Overrides Sub OnControlEvent(ByVal sender As Forms.Control, ByVal e As Forms.ControlEventArg)
            Dim tg As TreeGrid

            MyBase.OnControlEvent(sender, e)

            If sender.Name = "TreeGridSearchResult" Then
                If TypeOf e Is OblaTec.BW2Browser.Controls.TreeGrid.QueryNewItemMember Then
                    With CType(e, OblaTec.BW2Browser.Controls.TreeGrid.QueryNewItemMember)
                        ' Replaces whatever list the grid would offer with this single entry;
                        ' Handled stops further processing.
                        .NewItemMembers = {Menus("d2fd71e9-0b3c-4034-be4f-813c62e54ca8")}
                        .Handled = True
                    End With
                ElseIf TypeOf e Is TreeGrid.OnShowContextMenu Then
                    ' The enabled state and the place drop-down are recomputed on each
                    ' context-menu request, so they follow the current selection.
                    UpdateContextMenuItems()
                ElseIf TypeOf e Is TreeGrid.BeforeEditCell Then
                    With CType(e, TreeGrid.BeforeEditCell)
                        tg = CType(sender, TreeGrid)

                        ' Each managed column is editable only when the matching product-variant
                        ' flag read from the grid table is True; otherwise EditProperty is cleared
                        ' and the event marked handled, which blocks the edit.
                        If .ColumnName = "WarehousePlaceItem_BatchNumber" Then
                            If CType(tg.InnerTable.GetValue("ProductVariant_RequireChargeNumbers"), Boolean) = False Then
                                .EditProperty = Nothing
                                .Handled = True
                            End If
                        ElseIf .ColumnName = "WarehousePlaceItem_SerialNumber" Then
                            If CType(tg.InnerTable.GetValue("ProductVariant_RequireSerialNumbers"), Boolean) = False Then
                                .EditProperty = Nothing
                                .Handled = True
                            End If
                        ElseIf .ColumnName = "WarehousePlaceItem_WarehousePlace_ID" Then
                            If CType(tg.InnerTable.GetValue("ProductVariant_WarehousePlaceManaged"), Boolean) = False Then
                                .EditProperty = Nothing
                                .Handled = True
                            End If
                        End If
                    End With
                End If
            End If

        End Sub

        Protected Overrides Sub OnMenuItemClickInternal(ByVal sender As Tools.MenuItem, ByVal Button As MouseButtons)
            MyBase.OnMenuItemClickInternal(sender, Button)

            ' Only a left click on the toolbar entry creates and shows a new item.
            If Button = Windows.Forms.MouseButtons.Left Then
                Select Case sender.Key
                    Case "PurchaseOrders"
                        Portal.CreateItem("cbca85a2-353d-4421-8057-e16b07ce1f90", False).Show()
                End Select
            End If
        End Sub

        Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As System.Windows.Forms.MouseButtons)
            Dim keysSplit() As String
            Dim key1 As String

            MyBase.OnMenuItemClick(Key, button)

            ' Drop-down entries built in UpdateContextMenuItems carry the place ID after a colon,
            ' so only the part before it selects the case; for example "SetWarehousePlace:42"
            ' gives key1 "SetWarehousePlace" and place 42.
            keysSplit = Split(Key, ":")
            key1 = keysSplit(0)

            Select Case key1
                Case "SetWarehousePlace"
                    keysSplit = Split(Key, ":")
                    ' With an ID suffix the place is applied directly, and the string is converted
                    ' to Long when passed. Without it, the user picks a place in a browse dialog.
                    If keysSplit.Length >= 2 Then
                        SetWarehousePlace(keysSplit(1))
                    Else
                        Dim tgSR As TreeGrid
                        Dim dt As Tools.Table
                        Dim warehouseID As Long
                        Dim contextID As Long
                        Dim contextFilter As String
                        Dim itemGUID As String
                        Dim ConstValue As String
                        Dim filter As String

                        tgSR = Host.Control("TreeGridSearchResult")
                        dt = tgSR.InnerTable
                        warehouseID = CType(dt.GetValue("WarehousePlaceItem_Warehouse_ID"), Long)
                        contextID = 0
                        contextFilter = ""

                        ' Limits the browse dialog to places whose warehouse belongs to the row's
                        ' company site, e.g. "Warehouse_CompanySite_ID=7" for site 7.
                        contextFilter = "Warehouse_CompanySite_ID=" & CStr(CType(dt.GetValue("WarehousePlaceItem_CompanySite_ID"), Long))
                        itemGUID = "41420443-f8d1-4a7d-b1cf-e5035d3f4118"
                        ConstValue = contextFilter
                        filter = ""
                        contextID = Browse(itemGUID, 0, ConstValue, filter, Nothing)

                        ' Browse returns 0 when no place was chosen, and nothing is changed in
                        ' that case.
                        If Not contextID = 0 Then
                            SetWarehousePlace(contextID)
                        End If
                    End If

                Case "SetChargeNumber"
                    If True Then
                        Dim value As String = InputBox("WarehousePlaceItem_BatchNumber", "SetChargeNumber", "msgbox2", "", Nothing, False)
                        ' A cancelled input box gives Nothing and nothing is changed; an empty
                        ' entry is still written as the batch number.
                        If Not value Is Nothing Then
                            SetChargeNumber(value)
                        End If
                    End If
            End Select
        End Sub

        Private Sub SetWarehousePlace(ByVal value As Long)
            Application.Hourglass()

            Try
                Dim tg As TreeGrid

                tg = Host.Control("TreeGridSearchResult")
                With tg
                    Dim dt As Tools.Table = .InnerTable
                    Dim BaseItemIDs() As Long
                    Dim itemIDs() As Long

                    itemIDs = tg.GetSelectedIDs(BaseItemIDs)

                    Dim bis() As BusinessItem = Portal.OpenItems(itemIDs, BaseItemIDs, BusinessItem.OpenStyle.OpenForWrite, Nothing, Nothing)
                    ' The warehouse is looked up from the chosen place so both columns on each row
                    ' stay consistent with each other.
                    Dim warehouseId As Long = GetSQLValue("SELECT WarehousePlace_Warehouse_ID FROM terpWarehousesPlaces WHERE WarehousePlace_ID=" & value)

                    ' SuppressPropertyChanged is set before both values are assigned, on every
                    ' opened item.
                    For i As Integer = 0 To bis.GetUpperBound(0)
                        bis(i).SuppressPropertyChanged = True
                        bis(i).Properties("WarehousePlaceItem_Warehouse_ID").ManagedValue = warehouseId
                        bis(i).Properties("WarehousePlaceItem_WarehousePlace_ID").ManagedValue = value
                    Next

                    ' One save and close for all selected rows after every value has been set.
                    Portal.SaveAndCloseItems(bis, pi:=Nothing)
                End With
            Finally
                Application.EndHourglass()
            End Try
        End Sub

        Private Sub SetChargeNumber(ByVal value As String)
            Application.Hourglass()

            Try
                Dim tg As TreeGrid

                tg = Host.Control("TreeGridSearchResult")
                With tg
                    Dim dt As Tools.Table = .InnerTable
                    Dim BaseItemIDs() As Long
                    Dim itemIDs() As Long

                    itemIDs = tg.GetSelectedIDs(BaseItemIDs)

                    Dim bis() As BusinessItem = Portal.OpenItems(itemIDs, BaseItemIDs, BusinessItem.OpenStyle.OpenForWrite, Nothing, Nothing)
                    Dim i As Integer
                    For i = 0 To bis.GetUpperBound(0)
                        bis(i).Properties("WarehousePlaceItem_BatchNumber").ManagedValue = value
                    Next

                    Portal.SaveAndCloseItems(bis, pi:=Nothing)
                End With
            Finally
                Application.EndHourglass()
            End Try
        End Sub

        ''' <summary>
        ''' Called on every context-menu request. It sets Enabled on both bulk commands and, for the
        ''' place command, refreshes its drop-down of recent places. Product variant, company site
        ''' and flags are read from the grid table without a row index.
        ''' </summary>
        Private Sub UpdateContextMenuItems()
            Dim tgSR As TreeGrid
            Dim dt As Tools.Table
            Dim productVariantID As Long
            Dim companySiteID As Long

            tgSR = Host.Control("TreeGridSearchResult")
            dt = tgSR.InnerTable
            productVariantID = CType(dt.GetValue("WarehousePlaceItem_ProductVariant_ID"), Long)
            companySiteID = CType(dt.GetValue("WarehousePlaceItem_CompanySite_ID"), Long)

            ' Both commands need a single product variant across the selection plus the matching
            ' variant flag; the place command uses WarehousePlaceManaged and the batch command
            ' RequireChargeNumbers.
            Dim isEnabled As Boolean = IsOneProductVariantSelected()
            Menus("SetWarehousePlace").Enabled = isEnabled AndAlso CType(dt.GetValue("ProductVariant_WarehousePlaceManaged"), Boolean)
            Menus("SetChargeNumber").Enabled = isEnabled AndAlso CType(dt.GetValue("ProductVariant_RequireChargeNumbers"), Boolean)

            If Menus("SetWarehousePlace").Enabled Then
                Dim tWarehousePlaces As Tools.Table
                Dim sItems As String


                Menus("SetWarehousePlace").AllowDropDown = True

                ' The query and rebuild run only when either cached ID is 0 or differs. For
                ' example, two menus opened in a row on variant 12 at site 3 query once, and
                ' switching to variant 15 queries again.
                If lastPVID = 0 OrElse Not productVariantID = lastPVID OrElse lastCSID = 0 OrElse Not companySiteID = lastCSID Then
                    ' Picks, for this site and variant, the places that hold or held items, takes
                    ' the five with the latest MaxDateIn, and returns their code, remarks, type
                    ' and warehouse code. The column order matters because the loop below reads
                    ' columns 0, 2 and 3 by index.
                    sItems = "SELECT WarehousePlace_ID, WarehousePlace_Code, WarehousePlace_Remarks, WarehousePlace_Type_Dimension_ID, Warehouse_Code" & _
                        " FROM terpWarehousesPlaces INNER JOIN terpwarehouses ON Warehouse_ID=WarehousePlace_Warehouse_ID WHERE WarehousePlace_ID IN " & _
                        "(SELECT  TOP 5 WarehousePlaceItem_WarehousePlace_ID" & _
                        " FROM" & _
                        " (SELECT WarehousePlaceItem_WarehousePlace_ID, MAX(WarehousePlaceItem_DateIn) MaxDateIn" & _
                        " FROM terpWarehousesPlacesItems" & _
                        " WHERE WarehousePlaceItem_WarehousePlace_ID IS NOT NULL AND WarehousePlaceItem_CompanySite_ID=" & companySiteID & _
                        " AND WarehousePlaceItem_ProductVariant_ID=" & productVariantID & _
                        " GROUP BY WarehousePlaceItem_WarehousePlace_ID) tWPIMax ORDER BY MaxDateIn DESC)"

                    tWarehousePlaces = Portal.GetTableNoCacheUpdate(sItems)

                    Menus("SetWarehousePlace").Clear()
                    lastPVID = productVariantID
                    lastCSID = companySiteID

                    ' Rows are shown sorted by warehouse code, then place code, not by recency.
                    tWarehousePlaces.SortIndexes.Add("Warehouse_Code", False, Nothing)
                    tWarehousePlaces.SortIndexes.Add("WarehousePlace_Code", False, Nothing)
                    tWarehousePlaces.SortIndexes.Sort()

                    For i As Integer = 0 To tWarehousePlaces.RowCount - 1
                        ' The key embeds the place ID so OnMenuItemClick can pass it straight to
                        ' SetWarehousePlace.
                        With Menus("SetWarehousePlace").Add("SetWarehousePlace:" & CStr(CType(tWarehousePlaces.GetValue(i, 0), Long)), "")
                            .CurrentCaption = CStr(tWarehousePlaces.GetValue(i, "Warehouse_Code")) & " - " & CStr(tWarehousePlaces.GetValue(i, "WarehousePlace_Code"))
                            ' Column 2 is WarehousePlace_Remarks and column 3 is the place type
                            ' dimension, whose picture name is taken from the cache.
                            .CurrentToolTipText = CStr(tWarehousePlaces.GetValue(i, 2))
                            .PictureID = Portal.Cache.GetItemTextPictureName(CType(tWarehousePlaces.GetValue(i, 3), Long))
                        End With
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns True when every selected row has the same product variant ID, and also when
        ''' nothing is selected because the loop then does not run.
        ''' </summary>
        Private Function IsOneProductVariantSelected() As Boolean
            Dim tg As TreeGrid
            Dim dt As Tools.Table
            Dim BaseItemIDs() As Long
            Dim itemIDs() As Long
            Dim productVariantID As Long
            Dim index As Integer
            Dim prevPVID As Long

            tg = Host.Control("TreeGridSearchResult")
            dt = tg.InnerTable
            itemIDs = tg.GetSelectedIDs(BaseItemIDs)
            prevPVID = 0

            For index = 0 To itemIDs.GetUpperBound(0)
                Dim i As Integer

                i = dt.GetRowIndex(itemIDs(index), tg.IDColumn)
                productVariantID = CType(dt.GetValue(i, "WarehousePlaceItem_ProductVariant_ID"), Long)

                ' A 0 in prevPVID means no variant has been seen yet, so the first row never
                ' fails. For example, variants 12 and 12 give True, while 12 and 15 return False
                ' at the second row.
                If Not prevPVID = 0 AndAlso Not prevPVID = productVariantID Then
                    Return False
                End If

                prevPVID = productVariantID
            Next

            Return True
        End Function
    End Class
End Namespace
