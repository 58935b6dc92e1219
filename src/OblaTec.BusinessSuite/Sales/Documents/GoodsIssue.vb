' Runs a goods-issue sales document that takes warehouse place items out of one warehouse.
' Choosing items from the grid's New menu adds one document item per place item, links the place
' item back to that document item, changes its status and stamps its out date, all in one DB
' script; the grid's Delete menu undoes this item by item. Release closes both document statuses
' and saves, and puts them back if the save fails. OnCheckForSave, OnClose and the m_ flags manage
' the close prompt, while saving or deleting the document re-dates or frees its linked place
' items.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.BW2Client
Imports Nortavex.BW2Client.Extensions
Imports Nortavex.ObjectModel

Namespace Sales.Documents
    Public Class GoodsIssue
        Inherits DocumentBase

        ''' <summary>
        ''' True only while Release runs SaveAndClose, so OnCheckForSave does not prompt again
        ''' during that save.
        ''' </summary>
        Protected m_saving As Boolean = False
        ''' <summary>
        ''' Passes a Cancel choice from OnCheckForSave to OnClose, which cancels the close and
        ''' resets this flag.
        ''' </summary>
        Protected m_cancelled As Boolean = False
        ''' <summary>
        ''' Set once Release's SaveAndClose returns without an exception; while it is False, the
        ''' Finally block puts the statuses back.
        ''' </summary>
        Protected m_CouldSave As Boolean = False

#Region "OnCreate"

        ''' <summary>
        ''' Registers the Release and Cancel menus. The toolbar, UpdateToolBar and OnCheckForSave
        ''' later find them by these keys.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            Menus.Add("Release", "Release", "item_released", "")
            Menus.Add("Cancel", "Cancel", "delete", "")
        End Sub

#End Region

#Region "SetAutoNumberFilter"

        Protected Overrides Sub SetAutoNumberFilter()
            MyBase.SetAutoNumberFilter()
            ' Sets the number-range key this document type uses after the base class has set up
            ' its own filter.
            Properties("Runtime_AutoNumberFilter").ManagedValue = "SalesDocument_Number_GoodsIssue"
        End Sub

#End Region

#Region "OnLayout"

        ''' <summary>
        ''' The place-items grid can be edited only while the edit status is Editing; every other
        ''' status, Closed included, makes it read-only.
        ''' </summary>
        Protected Overrides Sub OnLayout()
            Dim tg As OblaTec.BW2Browser.Controls.TreeGrid = Host.Control("TGWarehousesPlacesItems")

            Select Case CLng(Properties("SalesDocument_Edit_Status_Dimension_ID").Value)
                Case SalesPurchaseBase.DocumentEditStatus.ID.Editing
                    tg.ReadOnly = False
                Case Else
                    tg.ReadOnly = True
            End Select
        End Sub

#End Region

#Region "OnFillToolBar"

        Protected Overrides Sub OnFillToolBar()
            MyBase.OnFillToolBar()

            Host.ToolBar.Add(Menus("Release"), True, 0)
            Host.ToolBar.Add(Menus("Cancel"), True, 0)

            UpdateToolBar()
        End Sub

#End Region

        ''' <summary>
        ''' Grid menu clicks run the add or remove routine and then refresh the toolbar, because the
        ''' number of document items decides whether Release is enabled. Enabled-state queries for
        ''' the same two keys are only marked handled.
        ''' </summary>
        Protected Overrides Sub OnControlEvent(sender As Forms.Control, e As Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)

            Select Case sender.Name
                Case "TGWarehousesPlacesItems"
                    Dim tge As OblaTec.BW2Browser.Controls.TreeGrid.QueryMenuItemEnabled = TryCast(e, OblaTec.BW2Browser.Controls.TreeGrid.QueryMenuItemEnabled)
                    If tge Is Nothing Then
                        Select Case e.Name
                            Case "MenuItem.NewItem"
                                e.Handled = True
                                AddWarehousesPlacesItems()
                                UpdateToolBar()
                            Case "MenuItem.DeleteItem"
                                e.Handled = True
                                RemoveWarehousesPlacesItems()
                                UpdateToolBar()
                        End Select
                    Else
                        Select Case tge.Key
                            Case "NewItem", "DeleteItem"
                                tge.Handled = True
                        End Select
                    End If
            End Select
        End Sub

#Region "OnMenuItemClick"

        Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As System.Windows.Forms.MouseButtons)
            MyBase.OnMenuItemClick(Key, button)

            Select Case Key
                Case "Cancel"
                    ' Cancel asks first. A document that was never saved (ID 0) is just closed,
                    ' and a saved one is deleted.
                    If MsgBox("ReallyDeleteGoodsIssue", "Prime", MessageBoxStyle.Question, MessageBoxButtonStyle.YesNo, Nothing, "") <> MessageBoxButton.Yes Then Return
                    If ID = 0 Then
                        Me.Close()
                    Else
                        Delete()
                    End If
                Case "Release"
                    ' Both statuses are set to Closed before saving, so the save writes the
                    ' document as released.
                    Properties("SalesDocument_Edit_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.DocumentEditStatus.ID.Closed
                    Properties("SalesDocument_Status_Dimension_ID").ManagedValue = DocumentStatus.ID.Closed

                    ' Keeps OnCheckForSave from asking its save question while SaveAndClose runs.
                    m_saving = True

                    Silent = True
                    Try
                        SaveAndClose()
                        m_CouldSave = True
                    Catch ex As BW2DataException
                        OnDataException(ex, False)
                    Catch ex As Exception
                        MsgBox(ex.Message, "Prime", MessageBoxStyle.Critical, MessageBoxButtonStyle.OkOnly, Nothing, "")
                    Finally
                        Silent = False
                        m_saving = False
                        ' If the save threw, the statuses go back to Editing and InProcess, so the
                        ' document stays editable and the grid is not locked.
                        If m_CouldSave = False Then
                            Properties("SalesDocument_Edit_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.DocumentEditStatus.ID.Editing
                            Properties("SalesDocument_Status_Dimension_ID").ManagedValue = DocumentStatus.ID.InProcess
                        End If
                    End Try
            End Select
        End Sub

#End Region


#Region "OnSaveInternal"

        ''' <summary>
        ''' Runs inside the document save, so the out-date updates go into the same DBScript as the
        ''' document itself.
        ''' </summary>
        Protected Overrides Sub OnSaveInternal(DBS As DBScript, PropertyResolver As Hashtable)
            MyBase.OnSaveInternal(DBS, PropertyResolver)

            UpdateDateOut(DBS)
        End Sub

        Private Sub UpdateDateOut(dbs As DBScript)
            ' A document with ID 0 has no stored items that could be linked to place items yet, so
            ' there is nothing to re-date.
            If ID = 0 Then
                Return
            End If

            ' Finds every place item linked to any item of this document through the place item's
            ' goods-issue document-item column.
            Dim items As IReadOnlyList(Of ItemUniqueId) =
                DataTableProviderHelper.GetTableRows(GetTable($"SELECT WarehousePlaceItem_ID, WarehousePlaceItem_BOID
FROM terpSalesDocumentsItems
JOIN terpWarehousesPlacesItems ON SalesDocumentItem_ID = WarehousePlaceItem_GoodsIssue_SalesDocumentItem_ID
WHERE SalesDocumentItem_SalesDocument_ID = {ID}")).Select(Function(r) New ItemUniqueId(r.AsInt64("WarehousePlaceItem_ID"), r.AsInt64("WarehousePlaceItem_BOID"))).ToList()

            For Each wp In items
                Dim wpi As Warehouse.WarehouseItem = Portal.OpenTypedItem(Of Warehouse.WarehouseItem)(wp, BusinessItem.OpenStyle.Normal)
                Try
                    ' Copies the current document date onto each linked place item, so they follow
                    ' any later change to the document date.
                    wpi.Properties("WarehousePlaceItem_DateOut").ManagedValue = DocumentDate
                    wpi.SaveAndCloseToDBScript(dbs, False)
                Finally
                    ' Closes the place item even if setting or saving fails, so no opened item is
                    ' left behind.
                    BusinessItem.CloseItemIfOpen(wpi)
                End Try
            Next
        End Sub

#End Region

#Region "OnDeleteItem"

        ''' <summary>
        ''' Called with the ID of the document being deleted. It frees each place item linked to
        ''' that document's items: it clears the link and the out date, sets the status looked up by
        ''' the first GUID (the same status that AddWarehousesPlacesItems lets users pick from) and
        ''' queues the change in the delete's additional script.
        ''' </summary>
        Public Shared Sub OnDeleteItem(ByVal ItemID As Long, ByVal BOI As BusinessObjectInfo, ByVal DeleteInfo As DeleteInfo)
            Dim WarehousePlaceEmpty As Long = DeleteInfo.Portal.GetItemIDbyGUID("a5ae5899-5495-4934-9618-51565742b1b8")

            Dim tbl As Table = DeleteInfo.Portal.GetTable("SELECT WarehousePlaceItem_ID, WarehousePlaceItem_BOID FROM terpWarehousesPlacesItems WHERE WarehousePlaceItem_GoodsIssue_SalesDocumentItem_ID IN (SELECT SalesDocumentItem_ID FROM terpSalesDocumentsItems WHERE SalesDocumentItem_SalesDocument_ID=" & ItemID & ")")
            For RowIndex As Integer = 0 To tbl.RowCount - 1
                Dim wpi As BusinessItem = DeleteInfo.Portal.OpenItem(tbl.GetValue(RowIndex, "WarehousePlaceItem_ID"), tbl.GetValue(RowIndex, "WarehousePlaceItem_BOID"), BusinessItem.OpenStyle.OpenForWrite)
                wpi.Properties("WarehousePlaceItem_GoodsIssue_SalesDocumentItem_ID").ManagedValue = Nothing
                wpi.Properties("WarehousePlaceItem_Status_Dimension_ID").ManagedValue = WarehousePlaceEmpty
                wpi.Properties("WarehousePlaceItem_DateOut").ManagedValue = Nothing
                wpi.SaveAndCloseToDBScript(DeleteInfo.AdditionalDBScript, False)
            Next
        End Sub

#End Region

#Region "OnCheckForSave"

        ''' <summary>
        ''' The question is skipped when sub-requests are suppressed or Release is saving. Yes
        ''' clicks Release, which saves and closes, and sets DontSave so the base class does not
        ''' save a second time. No or OK deletes a document that was already stored. Cancel throws a
        ''' cancellation exception.
        ''' </summary>
        Protected Overrides Sub OnCheckForSave(ByRef DontSave As Boolean, ByRef Cancel As Boolean)
            If SuppressSubRequests = False AndAlso m_saving = False Then
                Dim ReturnValue As MessageBoxButton

                If Menus("Release").Enabled = True Then
                    ReturnValue = MsgBox("SaveDiscardChangesCancel", "Save", MessageBoxStyle.Question, MessageBoxButtonStyle.YesNoCancel, Nothing, "Save;DiscardChanges;Cancel")
                Else
                    ' When Release is disabled there is no save choice, only discard or cancel.
                    ReturnValue = MsgBox("DiscardChangesCancel", "Prime", MessageBoxStyle.Question, MessageBoxButtonStyle.OKCancel, Nothing, "DiscardChanges;Cancel")
                End If

                Select Case ReturnValue
                    Case MessageBoxButton.Yes
                        Try
                            Menus("Release").Click()
                        Finally
                            m_saving = False
                        End Try
                        DontSave = True
                    Case MessageBoxButton.No, MessageBoxButton.OK
                        If ID <> 0 Then
                            Delete()
                        End If
                        DontSave = True
                    Case MessageBoxButton.Cancel
                        m_cancelled = True

                        Throw New BW2CancelledException("UserCancelled", Nothing)
                End Select
            End If

            MyBase.OnCheckForSave(DontSave, Cancel)
        End Sub

#End Region

#Region "OnClose"

        ''' <summary>
        ''' Stops the close after the user chose Cancel in OnCheckForSave, then clears the flag so
        ''' the next close attempt is not blocked.
        ''' </summary>
        Protected Overrides Sub OnClose(ByRef cancel As Boolean)
            MyBase.OnClose(cancel)

            If m_cancelled = True Then
                cancel = True
                m_cancelled = False
            End If
        End Sub

#End Region

#Region "UpdateToolBar"

        Protected Overridable Sub UpdateToolBar()
            Try
                ' Both menus start disabled. If the status read or the count query fails, the
                ' exception is only logged and the menus stay disabled.
                Menus("Release").Enabled = False
                Menus("Cancel").Enabled = False

                Select Case CLng(Properties("SalesDocument_Edit_Status_Dimension_ID").Value)
                    Case SalesPurchaseBase.DocumentEditStatus.ID.Editing
                        If ID <> 0 Then
                            ' Release needs a stored document with at least one item whose
                            ' business object is a member of the given object. For example, a new
                            ' unsaved document or one with zero such items keeps Release disabled
                            ' while Cancel stays enabled.
                            If CInt(GetSQLValue(ReplaceSQL("SELECT COUNT(*) FROM terpSalesDocumentsItems WHERE SalesDocumentItem_SalesDocument_ID=" & ID & " AND SalesDocumentItem_BOID IN ([{GetBusinessObjectMemberIDs(3fe286ee-c75f-48dc-9c73-1775b0205911)}])", False, Nothing, False))) > 0 Then
                                Menus("Release").Enabled = True
                            End If
                        End If
                        Menus("Cancel").Enabled = True
                End Select
            Catch ex As Exception
                Portal.Trace.Log(ex, Me)
            End Try
        End Sub

#End Region

#Region "AddWarehousesPlacesItems"

        Private Sub AddWarehousesPlacesItems()
            Try
                Dim DBS As DBScript = Portal.CreateDBScript

                ' The inserts and updates are queued and applied together by the single Execute at
                ' the end. An exception before that point means the script is never run, but the
                ' document may already have been saved by Save.
                DBS.AddBeginTransaction()
                DBS.AddCommitAllTransactionsOnExecute()

                Dim InventoryWarehousesPlacesItemStatus As Long = Portal.GetItemIDbyGUID("a5ae5899-5495-4934-9618-51565742b1b8")
                Dim WarehousePlaceEmpty As Long = Portal.GetItemIDbyGUID("7b993d00-5e9e-4f58-b525-bd89c66a3ac4")
                Dim WarehouseSelectedID As Long = Properties("SalesDocument_Warehouse_ID").Value

                ' Only place items in the document's warehouse that carry the first GUID's status
                ' can be picked. A picked item is then moved to the second GUID's status.
                Dim WarehousePlaceItems() As Long = BrowseMultiSelect("87d62c70-a7f5-4dee-9245-78cf191ed2da", "WarehousePlaceItem_Warehouse_ID=" & WarehouseSelectedID & " AND WarehousePlaceItem_Status_Dimension_ID=" & InventoryWarehousesPlacesItemStatus, "", MessageBoxButton.Cancel, Nothing)

                ' An empty or cancelled selection returns before anything is saved.
                If WarehousePlaceItems Is Nothing OrElse WarehousePlaceItems.Length = 0 Then Return
                ' A new document is saved first so the items get a real document ID.
                If ID = 0 Then Save()
                For RowIndex As Integer = 0 To WarehousePlaceItems.GetUpperBound(0)
                    ' Each selected place item is opened for write so its link, out date and
                    ' status can be updated after its document item is created.
                    Dim WarehousePlaceItem_Source As BusinessItem = OpenItem(WarehousePlaceItems(RowIndex), BusinessItem.OpenStyle.OpenForWrite, Nothing)

                    ' The new document item copies the place item's product variant and quantity,
                    ' so removing it later can subtract that same quantity.
                    Dim item As BusinessItem = CreateDocumentItem()
                    item.Properties("SalesDocumentItem_ProductVariant_ID").ManagedValue = CLng(WarehousePlaceItem_Source.Properties("WarehousePlaceItem_ProductVariant_ID").Value)
                    item.Properties("SalesDocumentItem_Quantity").ManagedValue = CDec(WarehousePlaceItem_Source.Properties("WarehousePlaceItem_Quantity").Value)
                    item.Properties("SalesDocumentItem_Warehouse_ID").ManagedValue = WarehouseSelectedID
                    item.Properties("SalesDocumentItem_SalesDocument_ID").ManagedValue = ID
                    item.SaveAndCloseToDBScript(DBS, False)

                    ' ResolveID points at the new document item's UniqueId, because that item only
                    ' gets a real ID when the script runs.
                    WarehousePlaceItem_Source.Properties("WarehousePlaceItem_GoodsIssue_SalesDocumentItem_ID").ManagedValue = New ResolveID(item.UniqueId)
                    WarehousePlaceItem_Source.Properties("WarehousePlaceItem_DateOut").ManagedValue = CDate(Properties("SalesDocument_Date").Value)
                    WarehousePlaceItem_Source.Properties("WarehousePlaceItem_Status_Dimension_ID").ManagedValue = WarehousePlaceEmpty
                    WarehousePlaceItem_Source.SaveAndCloseToDBScript(DBS, False)
                Next

                DBS.Execute()
            Catch ex As Exception
                MsgBox(ex.Message, "Prime", MessageBoxStyle.Critical, MessageBoxButtonStyle.OkOnly, Nothing, "")
            End Try
        End Sub

#End Region

#Region "RemoveWarehousesPlacesItems"

        Private Sub RemoveWarehousesPlacesItems()
            Try
                Dim DBS As DBScript = Portal.CreateDBScript

                DBS.AddBeginTransaction()
                DBS.AddCommitAllTransactionsOnExecute()

                ' An empty selection gives an upper bound of -1, so the loop body never runs.
                Dim WarehousesPlacesItemsSelected() As Long = CType(Host.Control("TGWarehousesPlacesItems"), OblaTec.BW2Browser.Controls.TreeGrid).GetSelectedIDs
                Dim WarehousePlaceEmpty As Long = Portal.GetItemIDbyGUID("a5ae5899-5495-4934-9618-51565742b1b8")

                For RowIndex As Integer = 0 To WarehousesPlacesItemsSelected.GetUpperBound(0)
                    Dim WarehousePlaceItem As BusinessItem = OpenItem(WarehousesPlacesItemsSelected(RowIndex), BusinessItem.OpenStyle.OpenForWrite, Nothing)

                    ' The place item's own link supplies the document item to reduce. The place
                    ' item's fields are then cleared, and its status goes back to the first GUID's
                    ' status.
                    Dim SalesDocumentItemID As Long = WarehousePlaceItem.Properties("WarehousePlaceItem_GoodsIssue_SalesDocumentItem_ID").Value
                    Dim DocumentItem As Table = GetTable("SELECT SalesDocumentItem_ID, SalesDocumentItem_BOID, SalesDocumentItem_Quantity FROM terpSalesDocumentsItems WHERE SalesDocumentItem_ID=" & SalesDocumentItemID)

                    Dim WarehousePlaceItemQuantity As Decimal = CDec(WarehousePlaceItem.Properties("WarehousePlaceItem_Quantity").Value)

                    WarehousePlaceItem.Properties("WarehousePlaceItem_GoodsIssue_SalesDocumentItem_ID").ManagedValue = Nothing
                    WarehousePlaceItem.Properties("WarehousePlaceItem_Status_Dimension_ID").ManagedValue = WarehousePlaceEmpty
                    WarehousePlaceItem.Properties("WarehousePlaceItem_DateOut").ManagedValue = Nothing
                    WarehousePlaceItem.SaveAndCloseToDBScript(DBS, False)

                    Dim DocumentItemQuantity As Decimal = CDec(DocumentItem.GetValue(0, "SalesDocumentItem_Quantity"))
                    ' A document item that covers more than this place item is reduced, and one
                    ' that covers the same or less is deleted. For example, a quantity of 5 less a
                    ' place item of 2 leaves 3, while 2 less 2 deletes the item.
                    If DocumentItemQuantity > WarehousePlaceItemQuantity Then
                        Dim DeliveryItem As BusinessItem = OpenItem(SalesDocumentItemID, BusinessItem.OpenStyle.OpenForWrite, Nothing)

                        DeliveryItem.Properties("SalesDocumentItem_Quantity").ManagedValue = DocumentItemQuantity - WarehousePlaceItemQuantity
                        DeliveryItem.SaveAndCloseToDBScript(DBS, False)
                    Else
                        DBS.AddDeleteItemUnchecked(SalesDocumentItemID, CLng(DocumentItem.GetValue(0, "SalesDocumentItem_BOID")))
                    End If

                    ' The script runs once per selected row. An exception stops the loop and shows
                    ' a message, so rows already handled stay applied.
                    DBS.Execute()
                Next
            Catch ex As Exception
                MsgBox(ex.Message, "Prime", MessageBoxStyle.Critical, MessageBoxButtonStyle.OkOnly, Nothing, "")
            End Try
        End Sub

#End Region

        ''' <summary>
        ''' The base currency check always passes for this document type.
        ''' </summary>
        Protected Overrides Function CheckFinancialAccountCurrencyIsValid() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' This document type always reports that the bank account security check is not needed.
        ''' </summary>
        Protected Overrides Function IsBankAccountSecurityCheckRequired() As Boolean
            Return False
        End Function

    End Class
End Namespace
