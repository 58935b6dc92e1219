' Extends the base dispatch overview with two context-menu actions on the documents grid, which
' switch the selected delivery notes back to editing or on to shipping. The enabled state of both
' actions is recomputed from the quantities in the line grid and the selected document's edit
' status. As an IMenuProvider the form exposes a fixed set of eight menu keys, and it raises
' MenuChanged when the line selection changes or survives a refresh. OnLayout must run before any
' line-grid event, because it wires m_DeliveryNoteLinesGrid. The vertical splitter position is
' restored from user settings on layout and saved again on close.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.Business

Namespace Warehouse
Public Class OverviewSalesOrdersDispatch
    Inherits OverviewOrdersDispatchBase
    Implements IMenuProvider

#Region " Variables "
    ''' <summary>
    ''' Assigned in OnLayout. Its SelectedItemIDChanged and DataRefreshed events drive MenuChanged,
    ''' and m_CurrentSelectedLineId remembers the last selected line for the refresh check.
    ''' </summary>
    Private WithEvents m_DeliveryNoteLinesGrid As TreeGrid
    'OwnerWrapper
    Private m_CurrentSelectedLineId As Int64
#End Region

#Region " Constants "
    Protected Overridable ReadOnly Property TGDocumentsControlName As String
        Get
            Return "TreeGridSearchResult"
        End Get
    End Property

    ''' <summary>
    ''' Each menu is registered first and then attached as a context-menu controller on the
    ''' documents grid, so both actions appear on that grid's rows.
    ''' </summary>
    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()

        Me.Menus.Add("SetStatusEditing", "SetEditStatus_Editing", "item_edit")
        MyBase.AddMenuItemController("SetStatusEditing", Me.TGDocumentsControlName, "Custom", BusinessItem.MenuItemControllerType.ContextMenu)

        Me.Menus.Add("SetStatusShipping", "SetEditStatus_Shipping", "LogWarehouseShipping")
        MyBase.AddMenuItemController("SetStatusShipping", Me.TGDocumentsControlName, "Custom", BusinessItem.MenuItemControllerType.ContextMenu)
    End Sub

    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()

        CType(Me.Host.Control(Me.TGDocumentsControlName), TreeGrid).EnableActions = False


        'OwnerWrapper
        Me.m_DeliveryNoteLinesGrid = CType(Me.Host.Control(Me.TGDocumentItemsControlName), TreeGrid)
        Me.m_DeliveryNoteLinesGrid.EnableActions = False

        ' The splitter position falls back to 300 when no value is stored. OnClose writes the
        ' current position back under the same key.
        Me.Host.SplitterPosVertical = UserSettings.GetIntegerOrDefault("SplitterVal", 300)
    End Sub

    Protected Overrides Sub OnClose(ByRef cancel As Boolean)
        ' A failure while saving the setting is ignored, so closing is never blocked and the base
        ' OnClose still runs.
        Try
            UserSettings.SetValue("SplitterVal", Me.Host.SplitterPosVertical)
        Catch ex As Exception
            'Resharper disable EmptyExceptionBlock
        End Try

        MyBase.OnClose(cancel)
    End Sub

    Protected Overrides Sub GetFromWarehouse()
        MyBase.GetFromWarehouse()
        ' The documents grid is refreshed after the base work so that changed document data is
        ' shown.
        CType(Host.Control(TGDocumentsControlName), TreeGrid).RefreshData()
    End Sub
    Protected Overrides Sub UpdateMenuItems()
        MyBase.UpdateMenuItems()

        Dim innerTable As Table = CType(Me.Host.Control(Me.TGDocumentItemsControlName), TreeGrid).InnerTable
        Dim docIsInEditStatus As Boolean = False
        Dim tgDocuments As TreeGrid = CType(Host.Control(TGDocumentsControlName), TreeGrid)
        ' Zero means nothing is selected, which disables both actions in the Else branch.
        Dim docID As Int64 = tgDocuments.SelectedItemID
        If docID <> 0 Then
            Dim docRowNumber As Int32 = tgDocuments.InnerTable.GetRowIndex(docID, tgDocuments.IDColumn)
            ' A row index of -1 means the document is not in the table. docIsInEditStatus then
            ' stays False and Shipping stays disabled.
            If docRowNumber > -1 Then
                docIsInEditStatus = CLng(tgDocuments.InnerTable.GetValue(docRowNumber, "SalesDocument_Edit_Status_Dimension_ID")) = Nortavex.Business.Constants.Sales.Dimensions.EditStatusDelivering.Id
            End If

            Dim totalNotDeliveredQty As Decimal = 0
            Dim totalBookedToDeliveryNoteQty As Decimal = 0
            For i As Int32 = 0 To innerTable.RowCount - 1


                Dim bookedOnDN = GetOrderLineBookedQuantity(innerTable, i)
                Dim orderedQty = GetOrderLineQuantity(innerTable, i)

                ' Running sums are rounded to four decimals at each step. For example, a line
                ' ordered at 10 with 4 booked adds 6 to the not-delivered total and 4 to the
                ' booked total, which disables both actions.
                totalNotDeliveredQty = Math.Round(totalNotDeliveredQty + (orderedQty - bookedOnDN), 4)
                totalBookedToDeliveryNoteQty = Math.Round(totalBookedToDeliveryNoteQty + bookedOnDN, 4)

            Next

            ' Editing is enabled only when nothing is booked to a delivery note. Shipping is
            ' enabled only when nothing is left undelivered and the document is in the delivering
            ' edit status.
            Menus("SetStatusEditing").Enabled = totalBookedToDeliveryNoteQty = 0
            Menus("SetStatusShipping").Enabled = If(totalNotDeliveredQty <> 0, False, docIsInEditStatus)
        Else
            Menus("SetStatusEditing").Enabled = False
            Menus("SetStatusShipping").Enabled = False
        End If
    End Sub

    Protected Overrides Sub OnMenuItemClick(Key As String, button As System.Windows.Forms.MouseButtons)
        ' The base class handles its own keys first, and only these two keys are handled here.
        MyBase.OnMenuItemClick(Key, button)
        Select Case Key
            Case "SetStatusShipping"
                SetStatusShipping()
            Case "SetStatusEditing"
                SetStatusEditing()
        End Select
    End Sub
    ''' <summary>
    ''' Each selected item is opened, cast to a DeliveryNote and set to not delivered, and then all
    ''' are saved and closed together. The Finally block ends the hourglass even when one of these
    ''' steps throws.
    ''' </summary>
    Protected Overridable Sub SetStatusEditing()
        Application.Hourglass()
        Dim idmasters As Int64()
        Try
            Dim tgSearch As TreeGrid = CType(Me.Host.Control("TreeGridSearchResult"), TreeGrid)

            Dim table As Table = tgSearch.InnerTable


            ' GetSelectedIDs returns the local IDs and supplies the matching master IDs through
            ' idmasters. Both arrays are passed to OpenItems.
            Dim idlocals As Int64() = tgSearch.GetSelectedIDs(idmasters)

            Dim purchOrders As BusinessItem() = Portal.OpenItems(idlocals, idmasters, BusinessItem.OpenStyle.Normal, Nothing, Nothing)
            For n = 0 To purchOrders.GetUpperBound(0)
                CType(purchOrders(n), Sales.Documents.DeliveryNote).SetDeliveryStatus_NotDelivered()
            Next
            Portal.SaveAndCloseItems(purchOrders, pi:=Nothing)

        Finally
            Application.EndHourglass()
        End Try

    End Sub

    Protected Overridable Sub SetStatusShipping()
        Application.Hourglass()
        Dim idmasters As Int64()
        Try
            Dim tgSearch As TreeGrid = CType(Me.Host.Control("TreeGridSearchResult"), TreeGrid)

            Dim table As Table = tgSearch.InnerTable


            Dim idlocals As Int64() = tgSearch.GetSelectedIDs(idmasters)

            Dim purchOrders As BusinessItem() = Portal.OpenItems(idlocals, idmasters, BusinessItem.OpenStyle.Normal, Nothing, Nothing)
            For n = 0 To purchOrders.GetUpperBound(0)
                ' The registry setting CloseDeliveryNoteOnShipping is passed on to decide how each
                ' note is handled on shipping.
                CType(purchOrders(n), Sales.Documents.DeliveryNote).SetStatusShipping(Nortavex.Business.Constants.Warehouse.Registry.CloseDeliveryNoteOnShipping.Value)
            Next
            Portal.SaveAndCloseItems(purchOrders, pi:=Nothing)

        Finally
            Application.EndHourglass()
        End Try

    End Sub

#End Region

#Region " IMenuProvider "
    ''' <summary>
    ''' Returns the menu provider connected to the control
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetMenuProvider() As IMenuProvider
        Return Me
    End Function

    ''' <summary>
    ''' The line ID is remembered for the refresh check, and MenuChanged tells listeners to query
    ''' GetMenus again.
    ''' </summary>
    Private Sub m_DeliveryNoteLinesGrid_SelectedItemIDChanged(sender As OblaTec.BW2Browser.Forms.Control, NewID As Long) Handles m_DeliveryNoteLinesGrid.SelectedItemIDChanged
        m_CurrentSelectedLineId = m_DeliveryNoteLinesGrid.SelectedItemID

        RaiseEvent MenuChanged(Me, EventArgs.Empty)
    End Sub

    Private Sub m_DeliveryNoteLinesGrid_DataRefreshed(sender As OblaTec.BW2Browser.Forms.Control) Handles m_DeliveryNoteLinesGrid.DataRefreshed
        ' After a refresh, MenuChanged is raised only when the selected line is still the
        ' remembered one.
        If m_DeliveryNoteLinesGrid.SelectedItemID = m_CurrentSelectedLineId Then
            RaiseEvent MenuChanged(Me, EventArgs.Empty)
        End If
    End Sub

    Public Function GetMenus() As System.Collections.Generic.IEnumerable(Of OblaTec.BW2Browser.Tools.MenuItem) Implements OblaTec.BW2Browser.Controls.IMenuProvider.GetMenus
        ' A closed form throws BW2CancelledException instead of building menus.
        If IsClosed Then
            Throw New OblaTec.BW2Browser.BusinessObjects.BW2CancelledException("Item was closed", Nothing)
        End If

        ' Enabled states are recomputed so the returned items reflect the current selection.
        UpdateMenuItems()
        Return New OblaTec.BW2Browser.Tools.MenuItem() { _
                        Menus("SetStatusEditing"), _
                        Menus("UndoGetFromWarehouse"), _
                        Menus("GetFromWarehouse"), _
                        Menus("UndoGetAllFromWarehouse"), _
                        Menus("GetAllFromWarehouse"), _
                        Menus("ResetDeliveredQuantity"), _
                        Menus("UpdateDeliveredQuantity"), _
                        Menus("SetStatusShipping")}
    End Function
    Public Event MenuChanged As IMenuProvider.MenuChangedEventHandler Implements IMenuProvider.MenuChanged
    Public Function GetSupportedMenuKeys() As System.Collections.Generic.IEnumerable(Of String) Implements OblaTec.BW2Browser.Controls.IMenuProvider.GetSupportedMenuKeys
        ' These are the same eight keys, in the same order, as GetMenus returns. Keep the two
        ' lists in step.
        Return { _
                        "SetStatusEditing", _
                        "UndoGetFromWarehouse", _
                        "GetFromWarehouse", _
                        "UndoGetAllFromWarehouse", _
                        "GetAllFromWarehouse", _
                        "ResetDeliveredQuantity", _
                        "UpdateDeliveredQuantity", _
                        "SetStatusShipping"}
    End Function

    Public Function GetOwnerBusinessObjectGuid() As String Implements IMenuProvider.GetOwnerBusinessObjectGuid
        Return MyBase.BusinessObject.GUID
    End Function

#End Region


End Class
End Namespace
