' Adds shipping-status commands for sales documents listed in a search grid. Two menu entries are
' registered at creation. They are offered in the grid's popup menu and, through the IMenuProvider
' members, to an outside menu host, but only when the focused row's edit status is Shipping.
' Choosing one opens every selected document for writing, sets a new status and saves them all in
' one call. Selection changes and data refreshes raise MenuChanged so a host can call GetMenus
' again, and the vertical splitter position is kept in user settings between sessions.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Database
Imports System.Windows.Forms


Namespace Warehouse
    Public Class OverviewSalesOrdersShipping
        Inherits OblaTec.BusinessSuite.BusinessSuiteBase
        Implements IMenuProvider

        Dim WithEvents m_DeliveryNoteGrid As TreeGrid
        ''' <summary>
        ''' The ID recorded by the last SelectedItemIDChanged event; DataRefreshed compares against
        ''' it to decide whether to raise MenuChanged.
        ''' </summary>
        Private m_CurrentSelectedId As Long

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            ' These keys must match the strings in OnMenuItemClick, GetMenus and
            ' GetSupportedMenuKeys, because lookups and dispatch go by key.
            Menus.Add("SetStatusPacking", "SetStatusPacking", "warehouseplaceitem_get", "")
            Menus.Add("SetStatusComplete", "SetDeliveryStatus_Complete", "flag-complete", "")
        End Sub

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()

            m_DeliveryNoteGrid = Host.Control("TreeGridSearchResult")
            m_DeliveryNoteGrid.EnableActions = False

            Dim tglines As TreeGrid = Host.Control("TGSalesDocumentItems")
            tglines.EnableActions = False

            ' Falls back to 300 when no value is stored yet; OnClose writes the current position
            ' back under the same key.
            Me.Host.SplitterPosVertical = UserSettings.GetIntegerOrDefault("SplitterVal", 300)
        End Sub

        Protected Overrides Sub OnClose(ByRef cancel As Boolean)
            ' Any exception while storing the splitter position is swallowed, so MyBase.OnClose
            ' still runs and closing is never blocked by the setting.
            Try
                UserSettings.SetValue("SplitterVal", Host.SplitterPosVertical)
            Catch ex As Exception

            End Try

            MyBase.OnClose(cancel)
        End Sub

        Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As System.Windows.Forms.MouseButtons)
            MyBase.OnMenuItemClick(Key, button)

            Select Case Key
                Case "SetStatusPacking"
                    SetStatusPacking()

                Case "SetStatusComplete"
                    SetStatusComplete()

            End Select
        End Sub

        Protected Overrides Sub OnControlEvent(ByVal sender As Forms.Control, ByVal e As Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)

            Select Case sender.Name
                Case "TreeGridSearchResult"
                    If TypeOf e Is OblaTec.BW2Browser.Controls.TreeGrid.OnShowPopupMenu Then
                        ' The same status check as GetMenus, so the popup menu and an outside menu
                        ' host offer the commands under the same condition.
                        If SelectedDeliveryNoteInStatusShipping() Then
                            CType(e, OblaTec.BW2Browser.Controls.TreeGrid.OnShowPopupMenu).MenuBar.Add(Menus("SetStatusPacking"))
                            CType(e, OblaTec.BW2Browser.Controls.TreeGrid.OnShowPopupMenu).MenuBar.Add(Menus("SetStatusComplete"))
                        End If
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Looks only at the focused row (SelectedItemID), not the full multi-selection, and reads
        ''' its edit status from the grid's inner table rather than loading the item.
        ''' </summary>
        Private Function SelectedDeliveryNoteInStatusShipping() As Boolean
            Dim dt As Tools.Table

            With m_DeliveryNoteGrid
                dt = .InnerTable
                Dim shItemID As Long = .SelectedItemID

                ' An ID of 0 means no row is focused, which returns False.
                If shItemID <> 0 Then
                    Dim i As Integer

                    i = dt.GetRowIndex(shItemID, .IDColumn)
                    ' GetRowIndex gives -1 when the ID is not in the inner table; that case also
                    ' counts as not in Shipping.
                    If i > -1 Then
                        If CType(dt.GetValue(i, "SalesDocument_Edit_Status_Dimension_ID"), Long) = SalesPurchaseBase.DocumentEditStatus.ID.Shipping Then
                            Return True
                        End If
                    End If
                End If

                Return False
            End With
        End Function

        Private Sub SetStatusPacking()
            Application.Hourglass()

            Try
                With m_DeliveryNoteGrid
                    Dim dt As Tools.Table = .InnerTable
                    Dim BaseItemIDs() As Long
                    Dim itemIDs() As Long

                    ' GetSelectedIDs fills BaseItemIDs through its argument and returns the
                    ' matching item IDs; OpenItems takes the two arrays side by side.
                    itemIDs = m_DeliveryNoteGrid.GetSelectedIDs(BaseItemIDs)

                    Dim bis() As BusinessItem = Portal.OpenItems(itemIDs, BaseItemIDs, BusinessItem.OpenStyle.OpenForWrite, Nothing, Nothing)
                    Dim i As Integer
                    For i = 0 To bis.GetUpperBound(0)
                        ' Every opened item moves to Delivering, whatever its current status; the
                        ' Shipping check applies only to showing the menu.
                        bis(i).Properties("SalesDocument_Edit_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.DocumentEditStatus.ID.Delivering
                    Next

                    ' All changed items are saved and closed together after the loop, so no item
                    ' is written until every status has been set.
                    Portal.SaveAndCloseItems(bis, pi:=Nothing)
                End With
            Finally
                ' Runs in Finally so the wait cursor is reset even when opening or saving throws.
                Application.EndHourglass()
            End Try
        End Sub

        Private Sub SetStatusComplete()
            Application.Hourglass()

            Try
                With Me.m_DeliveryNoteGrid
                    Dim dt As Tools.Table = .InnerTable
                    Dim BaseItemIDs() As Long
                    Dim itemIDs() As Long

                    itemIDs = Me.m_DeliveryNoteGrid.GetSelectedIDs(BaseItemIDs)

                    Dim bis() As BusinessItem = Portal.OpenItems(itemIDs, BaseItemIDs, BusinessItem.OpenStyle.OpenForWrite, Nothing, Nothing)
                    Dim i As Integer
                    For i = 0 To bis.GetUpperBound(0)
                        bis(i).Properties("SalesDocument_Edit_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.DocumentEditStatus.ID.Closed
                        ' The hook runs after the status is set to Closed and before the save, so
                        ' any change an override makes to the item goes into the same
                        ' SaveAndCloseItems call.
                        OnDeliveryNoteShipping(bis(i))
                    Next

                    Portal.SaveAndCloseItems(bis, pi:=Nothing)
                End With
            Finally
                Application.EndHourglass()
            End Try
        End Sub

        ''' <summary>
        ''' Empty in this class; called from SetStatusComplete once per item while it is open for
        ''' writing.
        ''' </summary>
        Public Overridable Sub OnDeliveryNoteShipping(ByVal bi As BusinessItem)
        End Sub

        Public Overrides Function GetMenuProvider() As IMenuProvider
            Return Me
        End Function

        Private Sub m_DeliveryNoteLinesGrid_SelectedItemIDChanged(sender As Forms.Control, NewID As Long) Handles m_DeliveryNoteGrid.SelectedItemIDChanged
            m_CurrentSelectedId = m_DeliveryNoteGrid.SelectedItemID
            ' Lets a menu host re-query GetMenus, because the result depends on the focused row's
            ' status.
            RaiseEvent MenuChanged(Me, EventArgs.Empty)
        End Sub

        Private Sub m_DeliveryNoteLinesGrid_DataRefreshed(sender As Forms.Control) Handles m_DeliveryNoteGrid.DataRefreshed
            ' After a refresh, MenuChanged is raised only if the focused row is still the one last
            ' recorded; the status of that row may have changed with the new data.
            If m_DeliveryNoteGrid.SelectedItemID = m_CurrentSelectedId Then
                RaiseEvent MenuChanged(Me, EventArgs.Empty)
            End If
        End Sub

        Public Function GetMenus() As IEnumerable(Of Tools.MenuItem) Implements IMenuProvider.GetMenus
            ' Once the form is closed, menu queries are refused with a cancellation exception
            ' instead of reading a grid that is gone.
            If IsClosed Then
                Throw New OblaTec.BW2Browser.BusinessObjects.BW2CancelledException("Item was closed", Nothing)
            End If

            If SelectedDeliveryNoteInStatusShipping() Then
                Return New Tools.MenuItem() {Menus("SetStatusPacking"), Menus("SetStatusComplete")}
            Else
                Return New Tools.MenuItem() {}
            End If
        End Function

        Public Function GetOwnerBusinessObjectGuid() As String Implements IMenuProvider.GetOwnerBusinessObjectGuid
            Return BusinessObject.GUID
        End Function

        ''' <summary>
        ''' Lists the same two keys that GetMenus can return and OnMenuItemClick handles.
        ''' </summary>
        Public Function GetSupportedMenuKeys() As IEnumerable(Of String) Implements IMenuProvider.GetSupportedMenuKeys
            Return New String() {"SetStatusPacking", "SetStatusComplete"}
        End Function

        Public Event MenuChanged As IMenuProvider.MenuChangedEventHandler Implements IMenuProvider.MenuChanged
    End Class
End Namespace
