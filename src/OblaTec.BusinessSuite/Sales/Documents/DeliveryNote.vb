' Implements the delivery-note document: it guards the line grid against changes that would break
' links to source lines or touch delivered or invoiced quantities, and drives the note's status
' through editing, delivering, shipping and closing. Grid events, menu clicks and line creation
' all pass through the private Is…Prohibited checks, which read registry settings and per-row
' flags from the grid's inner table and therefore need an interactive host. Packing and unpacking
' move the note to Delivering first, then hand its product lines to the warehouse packing engine
' inside one database script. Other actions open transfer wizards to invoices or from the source
' order, check whether reopening is allowed, or build a map route from the selected notes'
' addresses.
Option Explicit On

Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports System.Diagnostics
Imports Nortavex
Imports Nortavex.Business
Imports Nortavex.Business.Common
Imports Nortavex.Business.Sales

Namespace Sales.Documents

    Public Class DeliveryNote
        Inherits DocumentBase

        ''' <summary>
        ''' One trace source, shared by every delivery note instance, under the source name
        ''' "Business.Logistics".
        ''' </summary>
        Protected Shared ts As New TraceSource("Business.Logistics")

        ''' <summary>
        ''' Shared delete hook; unchecked, hard and forced deletes skip validation and go straight
        ''' to the base logic. For a grid multi-delete, the first call checks the whole selection in
        ''' one query and caches the ids in the caller's CustomData; later calls only test
        ''' membership. Example: selection 5,7,9 → call for 5 queries IN (5,7,9) and stores the
        ''' list, and calls for 7 and 9 find the list, leave itemIds empty and skip the query.
        ''' </summary>
        Public Shared Sub OnDeleteItem(ItemID As Long, BOI As Infos.BusinessObjectInfo, DeleteInfo As DeleteInfo)
            If Not DeleteInfo.IsDeletingUnchecked AndAlso
                    Not DeleteInfo.HardDelete AndAlso
                    Not DeleteInfo.IsForceDelete(ItemID) Then
                Dim itemIds = New List(Of Long)
                Dim callerInfo = DirectCast(DeleteInfo.CustomItem("ActionCallerInfo"), ActionCallerInfo)
                If callerInfo IsNot Nothing AndAlso TypeOf callerInfo.CallingObject Is TreeGrid Then
                    ' A stored list means an earlier call in the same grid delete already passed
                    ' the database check for the whole selection.
                    Dim validatedIds = (DirectCast(callerInfo.CustomData("DeliveryNoteDeleteValidatedIds"), List(Of Long)))
                    If validatedIds IsNot Nothing Then
                        If Not validatedIds.Contains(ItemID) Then
                            Throw New InvalidOperationException($"Delivery note id {ItemID} is not found in the list of validated ids, although the list is stored in the action info")
                        End If
                    Else
                        ' Without a cached list, every selected grid row is checked at once, not
                        ' only the row being deleted.
                        itemIds.AddRange(DirectCast(callerInfo.CallingObject, TreeGrid).GetSelectedIDs())
                        If Not itemIds.Contains(ItemID) Then
                            Throw New InvalidOperationException($"Delivery note id {ItemID} is not found in the list of ids to check provided by the grid")
                        End If
                    End If
                Else
                    ' Outside a grid, such as a delete from code or a form, only the single id is
                    ' checked.
                    itemIds.Add(ItemID)
                End If
                ' itemIds stays empty on the cached path, so the query runs once per selection and
                ' not once per row.
                If itemIds.Count > 0 Then
                    Const Message = "DeliveryNoteNotDeletable"
                    ' Existence check: any row means at least one listed document belongs to the
                    ' business-object group found under the fixed group GUID and is past the
                    ' Editing status, which blocks the whole delete.
                    Dim deliveryNotes =
                    BOI.Portal.GetTable($"SELECT 1 " &
                        $"FROM terpSalesDocuments " &
                        $"WHERE SalesDocument_ID IN ({String.Join(",", itemIds)}) AND " &
                        $"SalesDocument_BOID IN ({BOI.Portal.ConfigurationInfo.BusinessObjectGroupInfos("d66ed000-65a2-45ff-8f10-345655e87190").MembersID}) AND " &
                        $"SalesDocument_Edit_Status_Dimension_ID <> {SalesPurchaseBase.DocumentEditStatus.ID.Editing}")
                    If deliveryNotes.RowCount > 0 Then
                        If callerInfo IsNot Nothing Then
                            ' Ok is the same answer SetEditStatus_ManuallyClosed treats as "stop",
                            ' marking the multi-action as answered for the remaining items.
                            callerInfo.MultiActionAnswer = Forms.MessageBoxButton.Ok
                        End If
                        Throw New BW2CancelledException(Message, Nothing)
                    End If
                    ' Cached only after the query found no blocking document, so the list always
                    ' holds ids that passed.
                    If callerInfo IsNot Nothing Then callerInfo.CustomData("DeliveryNoteDeleteValidatedIds") = itemIds
                End If
            End If
            ' Reached only when no check threw; the base class then carries out the actual delete.
            ReflectionInfo.InvokeBaseClass()
        End Sub

        ''' <summary>
        ''' Intercepts only the line grid's delete menu item and drag-drop events. The dependency
        ''' check runs first, and the quantity check runs only if it did not already mark the event
        ''' handled, so the user sees at most one message. The base handler is always called last
        ''' with the event as marked here.
        ''' </summary>
        Protected Overrides Sub OnControlEvent(sender As Forms.Control, e As Forms.ControlEventArg)
            If sender.Name = "TGSalesDocumentItems" Then
                Dim tg = CType(sender, TreeGrid)

                If e.Name = "MenuItem.DeleteItem" Then
                    ' Dependency restriction: the selected line's type decides the page-break and
                    ' text exemption, and its LineHasSourceLine flag decides the outcome.
                    If IsDeleteItemProhibited(sender.SelectedItemID, tg.SelectedItemBOID) Then
                        MsgBox("DeliveryNoteWithDependenciesRestrictions", "Prime", Forms.MessageBoxStyle.Information, Forms.MessageBoxButtonStyle.OKOnly, Nothing, "")
                        e.Handled = True
                    End If

                    If Not e.Handled Then
                        Dim msgKey As String = Nothing
                        ' msgKey receives "AlreadyDelivered" or "AlreadyInvoiced" and is used
                        ' directly as the message key.
                        If IsOperationProhibitedByQuantity(sender.SelectedItemID, msgKey) Then
                            MsgBox(msgKey, "Prime", Forms.MessageBoxStyle.Information, Forms.MessageBoxButtonStyle.OKOnly, Nothing, "")
                            e.Handled = True
                        End If
                    End If
                ElseIf e.Name = "DragDrop" Then
                    Dim dde As TreeGrid.DragDropEvent = CType(e, TreeGrid.DragDropEvent)

                    If IsDragDropItemProhibited(dde.DragSource_ID, dde.DragSource_BOID) Then
                        ' A line with a source line may still be reordered under the same parent;
                        ' it is blocked only when dropped onto a subtotal line or moved to a
                        ' different parent.
                        If dde.DropTarget_BOID = Portal.GetItemIDbyGUID(GUID_SALES_LINE_SUBTOTAL) OrElse
                                dde.DragSource_ParentID <> dde.DropTarget_ParentID Then

                            MsgBox("DeliveryNoteWithDependenciesRestrictions", "Prime", Forms.MessageBoxStyle.Information, Forms.MessageBoxButtonStyle.OKOnly, Nothing, "")
                            dde.Handled = True
                        End If
                    End If

                    If Not e.Handled Then
                        Dim msgKey As String = Nothing
                        ' The quantity check reads the grid's currently selected row, not the drag
                        ' source ids.
                        If IsOperationProhibitedByQuantity(sender.SelectedItemID, msgKey) Then
                            MsgBox(msgKey, "Prime", Forms.MessageBoxStyle.Information, Forms.MessageBoxButtonStyle.OKOnly, Nothing, "")
                            e.Handled = True
                        End If
                    End If
                End If
            End If

            MyBase.OnControlEvent(sender, e)
        End Sub

        ''' <summary>
        ''' Keys in the sales Lines group are line-type GUIDs, resolved to business-object ids for
        ''' the exemption check; returning early skips the base handler, so no line is created.
        ''' </summary>
        Protected Overrides Sub OnMenuItemClick(Key As String, button As Windows.Forms.MouseButtons)
            If Constants.Sales.Groups.Lines.IsMember(Key) Then
                If IsCreateItemProhibited(Portal.GetItemIDbyGUID(Key)) Then
                    MsgBox("DeliveryNoteWithDependenciesRestrictions", "Prime", Forms.MessageBoxStyle.Information, Forms.MessageBoxButtonStyle.OKOnly, Nothing, "")
                    Return
                End If
            End If

            MyBase.OnMenuItemClick(Key, button)
        End Sub

        ''' <summary>
        ''' Passes line type 0, so the check runs without the page-break and text exemption that a
        ''' specific line type could get.
        ''' </summary>
        Public Overrides Sub AddDocumentItems()
            If IsCreateItemProhibited(0) Then
                MsgBox("DeliveryNoteWithDependenciesRestrictions", "Prime", Forms.MessageBoxStyle.Information, Forms.MessageBoxButtonStyle.OKOnly, Nothing, "")
                Return
            End If

            MyBase.AddDocumentItems()
        End Sub

        ''' <summary>
        ''' Creating any new line is refused when either restriction setting is on and any existing
        ''' row in the grid has a source line. The whole table is scanned because the new line has
        ''' no row yet. The settings are tested first, so the interactive-host requirement only
        ''' applies when a restriction is on.
        ''' </summary>
        Private Function IsCreateItemProhibited(lineBoid As Long) As Boolean
            ' This method is called as well from before menu item click to be executed
            ' The check is not required for pagebreak and text lines
            If (Constants.Sales.Registry.DeliveryNoteWithDependenciesRestrictionsSetting.Value OrElse
                        Constants.Sales.Registry.DeliveryNoteWithDependenciesRestrictToSourceSetting.Value) AndAlso
                    IsProhibitCheckRequired(lineBoid) Then
                ' Reads the grid's loaded rows, not the database; an empty grid returns False.
                Dim table = CType(Host.Control("TGSalesDocumentItems"), TreeGrid).InnerTable
                For rc = 0 To table.RowCount - 1
                    If CType(table.GetValue(rc, "LineHasSourceLine"), Boolean) Then
                        Return True
                    End If
                Next
            End If
            Return False
        End Function

        ''' <summary>
        ''' Only the general restriction setting applies to deletes, so with only the
        ''' restrict-to-source setting on, sourced lines can still be deleted while create and
        ''' drag-drop stay guarded.
        ''' </summary>
        Private Function IsDeleteItemProhibited(lineId As Long, lineBoid As Long) As Boolean
            If Constants.Sales.Registry.DeliveryNoteWithDependenciesRestrictionsSetting.Value AndAlso IsProhibitCheckRequired(lineBoid) Then
                If LineHasSourceLine(lineId) Then
                    Return True
                End If
            End If

            Return False
        End Function

        ''' <summary>
        ''' Same conditions as creation, but the flag is read for the single dragged line instead of
        ''' the whole table.
        ''' </summary>
        Private Function IsDragDropItemProhibited(lineId As Long, lineBoid As Long) As Boolean
            If (Constants.Sales.Registry.DeliveryNoteWithDependenciesRestrictionsSetting.Value OrElse
                        Constants.Sales.Registry.DeliveryNoteWithDependenciesRestrictToSourceSetting.Value) AndAlso
                        IsProhibitCheckRequired(lineBoid) Then
                If LineHasSourceLine(lineId) Then
                    Return True
                End If
            End If

            Return False
        End Function

        ''' <summary>
        ''' Delivered quantity is tested before invoiced, so a line with both gets
        ''' "AlreadyDelivered". Example: delivered 0, invoiced 2 → msg "AlreadyInvoiced", returns
        ''' True. msg is left unchanged when the result is False. The lineId argument is not read;
        ''' the grid's selected item id is used instead.
        ''' </summary>
        Private Function IsOperationProhibitedByQuantity(lineId As Long, ByRef msg As String) As Boolean
            Dim tg = DirectCast(Host.Control("TGSalesDocumentItems"), TreeGrid)
            Dim t = tg.InnerTable
            ' Finds the row by matching the item id against the SalesDocumentItem_ID column of the
            ' grid table.
            Dim r = t.GetRowIndex(tg.SelectedItemID, "SalesDocumentItem_ID")
            If t.GetValueAsDecimal(r, "SalesDocumentItem_Delivered_Quantity") > 0 Then
                msg = "AlreadyDelivered"
                Return True
            ElseIf t.GetValueAsDecimal(r, "SalesDocumentItem_Invoiced_Quantity") > 0 Then
                msg = "AlreadyInvoiced"
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Reads the per-row LineHasSourceLine flag from the loaded grid table, so it reflects rows
        ''' as they are shown rather than freshly queried.
        ''' </summary>
        Private Function LineHasSourceLine(lineId As Long) As Boolean
            Dim t = DirectCast(Host.Control("TGSalesDocumentItems"), TreeGrid).InnerTable
            Dim r = t.GetRowIndex(lineId, "SalesDocumentItem_ID")
            If CType(t.GetValue(r, "LineHasSourceLine"), Boolean) Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' The host check comes before the exemption, so even page-break or text lines throw when
        ''' there is no host. Every other line type returns True.
        ''' </summary>
        Private Function IsProhibitCheckRequired(lineBoid As Long) As Boolean
            If Host Is Nothing Then
                Throw New InvalidOperationException("Restrictions for delivery note line dependecies are implemented only in interactive mode")
            End If
            ' The check is required for all except for pagebreak and text lines
            If lineBoid = Constants.Sales.Objects.PageBreakLine.Id OrElse
                    lineBoid = Constants.Sales.Objects.TextLine.Id Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Shared action over all selected items: the grouping object decides which delivery notes
        ''' go into one invoice, and the generator builds each invoice, run under a progress item.
        ''' </summary>
        <CallableAction(CallableActionMode.SharedAction)>
        Public Shared Sub GenerateCollectiveInvoice(aci As ActionCallerInfo)
            Dim gen = New DeliveryNoteInvoiceGenerationWizard(Portal.CurrentInstance.Application.StartItem)
            gen.GenerateWithProgressItem(aci.RelatedItemIDRange, New DeliveryNoteCollectiveInvoiceGrouping(), New DeliveryNoteCollectiveInvoiceGenerator())
        End Sub

        <CallableAction(CallableActionMode.None)>
        Public Sub ProcessToInvoice()
            ' Opens the transfer-to-invoice item unsaved, passing this note's id, its
            ' business-object GUID, the invoice target type and its subject and number through
            ' Runtime_ properties.
            Dim bi = CreateItem(Constants.Sales.Objects.TransferToInvoice.Guid, False)
            bi.Properties("Runtime_Source_Item_ID").Value = ID
            bi.Properties("Runtime_Source_BusinessObject_Guid").Value = BusinessObject.GUID
            bi.Properties("Runtime_Target_BusinessObject_Guid").Value = Constants.Sales.Objects.Invoice.Guid
            bi.Properties("Runtime_Source_Subject").Value = Properties("SalesDocument_Subject").ValueAsString
            bi.Properties("Runtime_Source_Number").Value = Properties("SalesDocument_Number").ValueAsString
            bi.Show()
        End Sub

        <CallableAction(CallableActionMode.None)>
        Public Sub StartDeliveryOnPOS()
            ' Packing on the point of sale is refused while the note is still in Editing status.
            If CLng(Properties("SalesDocument_Edit_Status_Dimension_ID").ManagedValue) = SalesPurchaseBase.DocumentEditStatus.ID.Editing Then
                Throw New BW2CancelledException("A delivery note should be released in order to start the packing wizard", Nothing)
            End If

            Dim packingWizard = CType(CreateItem(Constants.Warehouse.Objects.PackingOnPosWizard.Guid, False), DeliveryOnPOS)
            packingWizard.Properties("Runtime_Source_Item_ID").Value = Properties("SalesDocument_ID").Value
            ' Shipping status is set only if the dialog closes with OK and the wizard reports the
            ' note fully packed; SetStatusShipping still throws if any open quantity remains.
            If packingWizard.ShowDialog() = BusinessItem.BW2DialogResult.OK Then
                If packingWizard.GetPackingStatus() = DeliveryOnPOS.PackingStatus.Packed Then
                    ' The registry setting decides whether shipping also closes the note.
                    Me.SetStatusShipping(Constants.Warehouse.Registry.CloseDeliveryNoteOnShipping.Value)
                End If
            End If
        End Sub

        Public Sub AutomaticPacking()
            ' Nothing selects the default packing proposal built in the overload below.
            AutomaticPacking(Nothing)
        End Sub

        ''' <summary>
        ''' Preconditions, in order: the note is saved, is not already Shipping, and has product
        ''' lines; Released or In process is then moved to Delivering, and any other status fails.
        ''' Example: a note in Editing is not moved and throws the wrong-status error. Packing
        ''' statements for all product lines are collected into one transactional script and
        ''' executed together.
        ''' </summary>
        Public Sub AutomaticPacking(proposal As Warehouse.IPackingProposal)
            If ID = 0 Then
                Throw New InvalidOperationException("Automatic packing if supported only for already saved delivery notes")
            End If
            If EditStatusId = Constants.Sales.Dimensions.EditStatusShipping.Id Then
                Throw New LocalizableException("SupportRequestItemsAlreadyShipped", "Automatic packing is allowed onyl if manuall or automatic packing have not been started yet")
            End If

            ' Only product lines are packed; text, page-break and other line types are left out.
            Dim itemsTable = GetTable(String.Format("SELECT SalesDocumentItem_ID " &
                                      "FROM terpSalesDocumentsItems " & vbCrLf &
                                      "WHERE SalesDocumentItem_SalesDocument_ID = {0} AND SalesDocumentItem_BOID = {1}",
                                      ID, Constants.Sales.Objects.ProductLine.Id))
            If itemsTable.RowCount = 0 Then
                Throw New LocalizableException("SupportRequestHasNoItems", "There are no items to pack")
            End If

            If EditStatusId = Constants.Sales.Dimensions.EditStatusReleased.Id OrElse
                        EditStatusId = Constants.Sales.Dimensions.EditStatusInProcess.Id Then
                ' This saves at once, so the Delivering status is stored even if packing below
                ' fails.
                SetDeliveryStatus_Delivering()
            End If
            If EditStatusId <> Constants.Sales.Dimensions.EditStatusDelivering.Id Then
                Throw New LocalizableException("SupportRequestDeliveryNoteWrongStatusPacking", "Automatic packing is not supported in this status of delivery note")
            End If

            ' Without a given proposal, stock is chosen first-in-first-out, wrapped in an
            ' interactive proposal that restricts it by warehouse.
            Dim packing As New Warehouse.AutomaticPacking(Me, If(proposal, New Warehouse.InteractiveRestrictByWarehousePackingProposal(New Warehouse.FifoPackingProposal(), Me)))
            Dim itemsToExecuteIDs = New List(Of Long)
            For i = 0 To itemsTable.RowCount - 1
                itemsToExecuteIDs.Add(CType(itemsTable.GetValue(i, "SalesDocumentItem_ID"), Long))
            Next

            Dim packingDocument As Warehouse.PackingDocument = New DeliveryNotePackingDocument(Me, itemsToExecuteIDs)

            Try
                Using dbs = Portal.CreateTransactionalDBScript()
                    packing.PackDocumentToDBScript(dbs, packingDocument)
                    ' Runs every collected packing statement in the transaction; the Using block
                    ' disposes of the script afterwards.
                    dbs.Execute()
                End Using
            Catch ex As Warehouse.InsufficientQuantityPackingException
                ' Turns the engine's shortage into a localized message filled with the variant id
                ' and the required quantity, shown with four decimals.
                Dim ex2 As New LocalizableException("MissingWarehouseItem", "inventory for product or variant [{productVariant:Medium}] is insufficient to pack the required quantity of [{requiredQuantity:f4}]")
                ex2.LocalizableMessage.SetDecimal("requiredQuantity", ex.RequiredQuantity)
                ex2.LocalizableMessage.SetId("productVariant", ex.WarehouseItems.ProductVariantId)
                Throw ex2
            Finally
                ' The packing document is closed whether packing succeeded, hit a shortage or
                ' failed otherwise.
                packingDocument.Close()
            End Try
        End Sub

        ''' <summary>
        ''' Reverses packing: allowed only from Shipping, moves the note back to Delivering and
        ''' saves before unpacking, then unpacks all product lines in one script. Unpacking uses a
        ''' serial-number-aware proposal over first-in-first-out stock.
        ''' </summary>
        Public Sub AutomaticUnPacking()
            If EditStatusId <> Constants.Sales.Dimensions.EditStatusShipping.Id Then
                Throw New LocalizableException("ItemsNotPacked", "Status can not be changed because items are not fully packed")
            End If

            Dim itemsTable = GetTable(String.Format("SELECT SalesDocumentItem_ID " &
                                      "FROM terpSalesDocumentsItems " & vbCrLf &
                                      "WHERE SalesDocumentItem_SalesDocument_ID = {0} " & vbCrLf &
                                      "AND SalesDocumentItem_BOID = {1}", ID, Constants.Sales.Objects.ProductLine.Id))
            If itemsTable.RowCount = 0 Then
                Throw New LocalizableException("SupportRequestHasNoItems", "There are no items to pack")
            End If

            SetDeliveryStatus_Delivering()

            Dim packing As New Warehouse.AutomaticPacking(Me, New Warehouse.InteractiveSerialNumberPackingProposal(New Warehouse.FifoPackingProposal(), Me))
            Dim itemsToExecuteIDs = New List(Of Long)
            For i = 0 To itemsTable.RowCount - 1
                itemsToExecuteIDs.Add(CType(itemsTable.GetValue(i, "SalesDocumentItem_ID"), Long))
            Next

            ' The transaction is opened by hand here and committed when the script executes.
            Using dbs = Portal.CreateDBScript()
                dbs.AddBeginTransaction()
                dbs.AddCommitAllTransactionsOnExecute()
                Dim packingDocument As Warehouse.PackingDocument = New DeliveryNotePackingDocument(Me, itemsToExecuteIDs)
                Try
                    packing.UnpackDocumentToDBScript(dbs, packingDocument)
                Finally
                    ' The packing document is closed after the statements are generated but before
                    ' the script is executed.
                    packingDocument.Close()
                End Try
                dbs.Execute()
            End Using
        End Sub

        <CallableAction(CallableActionMode.None)>
        Public Overrides Sub SetEditStatus_ManuallyClosed()
            ' In a multi-item action, only the first item asks for confirmation, and only
            ' interactively. "No" stores Ok as the shared answer, so this and every later item
            ' skip closing. Example: three notes selected, user answers Yes → answer unchanged and
            ' all three close; No → none close. Without an interactive session no prompt is shown
            ' and every item closes.
            If ActionCallerInfo.IsFirst AndAlso Application.Interactive AndAlso MsgBox("ManuallyCloseDocumentConfirmation", "Prime", Forms.MessageBoxStyle.Question, Forms.MessageBoxButtonStyle.YesNo, Nothing, "") <> Forms.MessageBoxButton.Yes Then
                ActionCallerInfo.MultiActionAnswer = Forms.MessageBoxButton.Ok
                Return
            End If

            If ActionCallerInfo.MultiActionAnswer <> Forms.MessageBoxButton.Ok Then
                MyBase.SetEditStatus_ManuallyClosed()
            End If
        End Sub

        <CallableAction(CallableActionMode.SharedAction)>
        Public Shared Sub ShowDeliveryAddressesOnGoogleMap(ByVal aci As ActionCallerInfo)
            ' Route from the first selected document's company site (or that site's account
            ' address if its street is empty) to the delivery account of the last selected note,
            ' with the other accounts as waypoints. At most 10 documents are accepted, and all
            ' must share one company site.
            If aci.RelatedItemIDRange.Length > 0 Then
                If aci.RelatedItemIDRange.Length > 10 Then
                    Throw New LocalizableException("GoogleMapWaypointsLimitExceeded", "The maximum number of documents for map route exceeded. The number is limited to 10.")
                End If
                ' Only the first selected id supplies the starting point.
                Dim singleDeliveryNoteSql = "SELECT CompanySite_Id, CompanySite_Street, CompanySite_HouseNumber, CompanySite_City, CompanySite_Country_Dimension_ID, Account_Street, Account_HouseNumber, Account_City, Account_Country_Dimension_ID " &
                    " FROM terpSalesDocuments " &
                    " LEFT JOIN terpCompaniesSites ON CompanySite_ID = SalesDocument_CompanySite_ID " &
                    " LEFT JOIN terpCompanies ON Company_ID = SalesDocument_Company_ID " &
                    " LEFT JOIN terpAccounts ON Company_Account_ID = Account_ID " &
                    " WHERE SalesDocument_ID = " & aci.RelatedItemIDRange.First()

                ' Restricted to delivery-note rows, so other selected document types are left out
                ' of the route.
                Dim deliveryNotesSql = "SELECT SalesDocument_ID, SalesDocument_AddressDeliveryNoteTo_Account_ID, SalesDocument_Account_ID, SalesDocument_CompanySite_ID FROM terpSalesDocuments " &
                                       "WHERE SalesDocument_BOID = " & Constants.Sales.Objects.DeliveryNote.Id & " AND SalesDocument_ID IN (" & String.Join(",", aci.RelatedItemIDRange) & ")"


                Dim tables = Portal.CurrentInstance.GetTables(singleDeliveryNoteSql, deliveryNotesSql)

                ' When either result is missing or empty, nothing is shown and no error is raised.
                If tables IsNot Nothing AndAlso tables.Length = 2 AndAlso tables(0) IsNot Nothing AndAlso tables(0).RowCount = 1 AndAlso
                 tables(1) IsNot Nothing AndAlso tables(1).RowCount >= 1 Then
                    Dim startingPointCompanySiteId = tables(0).GetValueAsInt64(0, "CompanySite_Id")

                    ' start document address info
                    Dim deliveryNoteStartStreet As String = CType(tables(0).GetValue("CompanySite_Street"), String)
                    Dim deliveryNoteStartHouseNumber As String = CType(tables(0).GetValue("CompanySite_HouseNumber"), String)
                    Dim deliveryNoteStartCity As String = CType(tables(0).GetValue("CompanySite_City"), String)
                    Dim startPostalAddress As PostalAddress = Nothing
                    ' The country name is filled only in the account fallback; the company-site
                    ' start has street, house number and city only.
                    If Not String.IsNullOrEmpty(deliveryNoteStartStreet) Then
                        startPostalAddress = New PostalAddress
                        startPostalAddress.Street = deliveryNoteStartStreet
                        startPostalAddress.HouseNumber = deliveryNoteStartHouseNumber
                        startPostalAddress.City = deliveryNoteStartCity
                    Else
                        startPostalAddress = New PostalAddress
                        startPostalAddress.Street = CType(tables(0).GetValue("Account_Street"), String)
                        startPostalAddress.HouseNumber = CType(tables(0).GetValue("Account_HouseNumber"), String)
                        startPostalAddress.City = CType(tables(0).GetValue("Account_City"), String)
                        startPostalAddress.CountryName = aci.GetCallingBusinessItem(False).Portal.Cache.GetItemTextMedium(CType(tables(0).GetValue("Account_Country_Dimension_ID"), Long))
                    End If
                    ' end document address info

                    ' selected document address info
                    Dim selectedDeliveryNoteAccountId As Long = 0

                    Dim accountIdList = New List(Of Long)

                    ' The last id in the selection becomes the route's destination.
                    Dim selectedDeliveryNoteId As Long = aci.RelatedItemIDRange.Last()
                    For i = 0 To tables(1).RowCount - 1
                        Dim deliveryNoteId As Long = CLng(tables(1).GetValue(i, "SalesDocument_ID"))
                        Dim accountIdDelivery As Long = CLng(tables(1).GetValue(i, "SalesDocument_AddressDeliveryNoteTo_Account_ID"))
                        ' A zero delivery-address account falls back to the document's own
                        ' account.
                        If accountIdDelivery = 0 Then
                            accountIdDelivery = CType(tables(1).GetValue(i, "SalesDocument_Account_ID"), Long)
                        End If
                        accountIdList.Add(accountIdDelivery)
                        If deliveryNoteId = selectedDeliveryNoteId Then
                            selectedDeliveryNoteAccountId = accountIdDelivery
                        End If
                        ' Any note from a different company site than the starting document stops
                        ' the whole action with an error.
                        If startingPointCompanySiteId <> tables(1).GetValueAsInt64(i, "SalesDocument_CompanySite_ID") Then
                            Throw New LocalizableException("DeliveryNoteCompanySiteNotSame", "It is not possible to to draw map for sales documents from different company sites selected")
                        End If
                    Next

                    ' Distinct gives one address per account, so several notes to the same
                    ' customer become one stop.
                    Dim deliveryNoteAccountsSql = "SELECT Account_ID, Account_Street, Account_HouseNumber, Account_City, Account_Country_Dimension_ID " &
                        " FROM terpAccounts " &
                        " WHERE Account_ID IN (" & String.Join(",", accountIdList.Distinct()) & ")"

                    Dim table = Portal.CurrentInstance.GetTable(deliveryNoteAccountsSql)
                    Dim postalAddresses = New List(Of PostalAddress)
                    Dim selectedPostalAddress As PostalAddress = Nothing
                    For i As Integer = 0 To table.RowCount - 1
                        Dim accountId As Long = CLng(table.GetValue(i, "Account_ID"))
                        Dim postalAddress As New PostalAddress
                        postalAddress.Street = CType(table.GetValue(i, "Account_Street"), String)
                        postalAddress.HouseNumber = CType(table.GetValue(i, "Account_HouseNumber"), String)
                        postalAddress.City = CType(table.GetValue(i, "Account_City"), String)
                        postalAddress.CountryName = aci.GetCallingBusinessItem(False).Portal.Cache.GetItemTextMedium(CType(table.GetValue(i, "Account_Country_Dimension_ID"), Long))
                        ' Example: accounts 11, 12 and 13 with the last note going to 13 →
                        ' destination 13, waypoints 11 and 12. An account shared with the
                        ' destination note is used only as the destination.
                        If accountId = selectedDeliveryNoteAccountId Then
                            selectedPostalAddress = postalAddress
                        Else
                            postalAddresses.Add(postalAddress)
                        End If
                    Next
                    Dim prov = New Nortavex.Connectivity.Google.Maps.GoogleMapsRouteProvider
                    ' Opens the built route URI with the system's default handler.
                    Process.Start(prov.GetGoogleMapsUri(startPostalAddress, selectedPostalAddress, postalAddresses))
                    ' end selected document address info
                End If
            End If
        End Sub

        <CallableAction(CallableActionMode.None)>
        Public Sub ProcessFromOrder()
            ' Finds source orders through each of this note's lines that links to an order line;
            ' GROUP BY returns one row per order. Exactly one source order is required.
            Dim documentIdSearch As String = "SELECT SalesDocument_ID, SalesDocument_Number, SalesDocument_Subject " &
                    " FROM terpSalesDocuments " &
                    " WHERE SalesDocument_ID IN (SELECT oItems.SalesDocumentItem_SalesDocument_ID " &
                    " FROM terpSalesDocumentsItems dnItems " &
                    " INNER JOIN terpSalesDocumentsItems oItems ON oItems.SalesDocumentItem_ID = dnItems.SalesDocumentItem_SourceOrder_SalesDocumentItem_ID " &
                    " WHERE dnItems.SalesDocumentItem_SalesDocument_ID = " & ID & " GROUP BY oItems.SalesDocumentItem_SalesDocument_ID)"

            ' The highest node order of this note's lines places the transferred lines after the
            ' current last line.
            Dim sqlNodeOrder As String = "SELECT MAX(SalesDocumentItem_NodeOrder) AS SalesDocumentItem_NodeOrder FROM terpSalesDocumentsItems WHERE SalesDocumentItem_SalesDocument_ID=" & ID
            Dim tables = Portal.GetTablesNoCacheUpdate(documentIdSearch, sqlNodeOrder)
            Dim sourceDocument = tables(0)

            If sourceDocument.RowCount = 0 Then
                Throw New LocalizableException("DeliveryNoteHasNoSourceOrderToUpdateItems", "Delivery note has no source order. Items cannot be updated.")
            ElseIf sourceDocument.RowCount > 1 Then
                Throw New LocalizableException("DeliveryNoteHasMultipleSourceOrderToUpdateItems", "Delivery note has multiple source orders. Items cannot be updated.")
            End If

            ' Calculate nodeOrder of last item of delivery note
            Dim targetTable = tables(1)
            Dim nodeOrder As Decimal = 0
            ' nodeOrder stays 0 when the query returns no row.
            If targetTable.RowCount <> 0 Then  ' Check for empty document
                nodeOrder = CType(targetTable.GetValue("SalesDocumentItem_NodeOrder"), Decimal)
            End If

            Dim documentId As Long = CType(tables(0).GetValue("SalesDocument_ID"), Long)

            ' Opens the transfer item unsaved, with the order as source, this note as target, and
            ' the insertion node order.
            Dim bi = CreateItem(Constants.Sales.Objects.TransferToExistingDeliveryNote.Guid, False)
            bi.Properties("Runtime_Source_Item_ID").Value = documentId
            bi.Properties("Runtime_Source_BusinessObject_Guid").Value = Constants.Sales.Objects.Order.Guid
            bi.Properties("Runtime_Target_BusinessObject_Guid").Value = Constants.Sales.Objects.DeliveryNote.Guid
            bi.Properties("Runtime_Source_Subject").Value = CType(sourceDocument.GetValue("SalesDocument_Subject"), String)
            bi.Properties("Runtime_Source_Number").Value = CType(sourceDocument.GetValue("SalesDocument_Number"), String)
            bi.Properties("Runtime_Target_Number").Value = Properties("SalesDocument_Number").ValueAsString
            bi.Properties("Runtime_Target_NodeOrder").Value = nodeOrder
            bi.Show()
        End Sub

        Protected Overrides Sub SetAutoNumberFilter()
            ' The base filter is set first and then overridden with the delivery-note numbering
            ' key.
            MyBase.SetAutoNumberFilter()
            Properties("Runtime_AutoNumberFilter").ManagedValue = "SalesDocument_Number_DeliveryNote"
        End Sub

        ''' <summary>
        ''' True when any line flagged as requiring delivery still has open quantity. Example:
        ''' quantity 5, delivered 3 → counted; quantity 5, delivered 5 → not counted.
        ''' </summary>
        Public Function RequiresDelivery() As Boolean
            Dim requiresDeliverySQL = "SELECT Count(1) FROM terpSalesDocumentsItems WHERE SalesDocumentItem_SalesDocument_ID = " & ID & " AND SalesDocumentItem_RequiresDelivery=1 AND SalesDocumentItem_Quantity-SalesDocumentItem_Delivered_Quantity>0"
            Dim requiresDeliveryCount = CInt(GetSQLValue(requiresDeliverySQL))
            If requiresDeliveryCount > 0 Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Same open-quantity test as RequiresDelivery but without the flag, so any line type with
        ''' quantity above delivered counts; SetStatusShipping relies on it.
        ''' </summary>
        Public Function RequiresPackaging() As Boolean
            Dim requiresPackagingSql = "SELECT Count(1) FROM terpSalesDocumentsItems WHERE SalesDocumentItem_SalesDocument_ID = " & ID & " AND SalesDocumentItem_Quantity-SalesDocumentItem_Delivered_Quantity>0"
            Dim requiresPackagingCount = CInt(GetSQLValue(requiresPackagingSql))
            If requiresPackagingCount > 0 Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' True as soon as any line of the note has a delivered quantity above zero.
        ''' </summary>
        Public Function HasPackedLines() As Boolean
            Dim packedLinesSql = "SELECT Count(1) FROM terpSalesDocumentsItems WHERE SalesDocumentItem_SalesDocument_ID = " & ID & " AND SalesDocumentItem_Delivered_Quantity>0"
            Dim packedLinesCount = CInt(GetSQLValue(packedLinesSql))
            If packedLinesCount > 0 Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Reopening is refused if any document with a status other than the one given by the fixed
        ''' GUID has lines linked to this note's lines, or if any warehouse place item refers to its
        ''' lines. Both queries run together and are not cached. Dependent documents are reported
        ''' first, with their numbers joined into the message.
        ''' </summary>
        Public Sub AssertIsAllowedToReopen(DependenciesReasonCaptionKey As String, PackedLinesReasonCaptionKey As String, Optional ShowMsgBoxIfError As Boolean = True)
            Dim sql() = {ReplaceSQL("SELECT SalesDocument_Number " &
                "FROM terpSalesDocumentsItems dependentLines " &
                    "JOIN terpSalesDocuments dependentDocs ON dependentDocs.SalesDocument_ID = dependentLines.SalesDocumentItem_SalesDocument_ID " &
                    "JOIN terpSalesDocumentsItems thisDeliveryNoteLines ON thisDeliveryNoteLines.SalesDocumentItem_ID = dependentLines.SalesDocumentItem_SourceDeliveryNote_SalesDocumentItem_ID " &
                "WHERE thisDeliveryNoteLines.SalesDocumentItem_SalesDocument_ID = " & ID & " AND dependentDocs.SalesDocument_Edit_Status_Dimension_ID <> [{GetItemIDbyGuid(3f7ad2d2-8d4e-4cd6-9d1c-99c27f3166e6)}]", False, Nothing, False),
                " SELECT COUNT(*) FROM terpSalesDocumentsItems JOIN terpWarehousesPlacesItems ON SalesDocumentItem_ID=WarehousePlaceItem_DeliveryNote_SalesDocumentItem_ID WHERE SalesDocumentItem_SalesDocument_ID = " & ID}

            Dim result = Portal.GetTablesNoCacheUpdate(sql)

            If (result(0).RowCount > 0) Then
                ' The HashSet removes repeats, so an invoice linked through several lines is
                ' listed once. Example: two lines in document 1001 → "1001".
                Dim issues = New HashSet(Of Integer)
                For i = 0 To result(0).RowCount - 1
                    issues.Add(result(0).GetValueAsInt32(i, "SalesDocument_Number"))
                Next
                Dim ex As New LocalizableException(DependenciesReasonCaptionKey, "Delivery note cannot be reopened due to dependent document(s) [{relatedDocument}]")
                ex.LocalizableMessage.SetString("relatedDocument", String.Join(",", issues))
                Throw ex
            End If
            ' Any warehouse place item linked to a line counts as packed and blocks reopening.
            If CInt(result(1).GetValue(0, 0)) > 0 Then
                Throw New LocalizableException(PackedLinesReasonCaptionKey, GetCaptionByKey(PackedLinesReasonCaptionKey))
            End If
        End Sub

        <CallableAction(CallableActionMode.None)>
        Public Sub SetDeliveryStatus_NotDelivered()
            AssertIsAllowedToReopen("DeliveryNoteCannotBeReopenedDueToDependencies", "DeliveryNoteCannotBeReopenedDuePackedLines", True)
            OnBeforeSetEditableStatus()
            Properties(Prefix & "Document_Delivery_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.DeliveryStatus.ID.NotDelivered
            Properties(Prefix & "Document_Edit_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.DocumentEditStatus.ID.Editing
            Me.SetReadOnly()
            Save()
        End Sub

        <CallableAction(CallableActionMode.None)>
        Public Sub SetDeliveryStatus_Delivering()
            Properties(Prefix & "Document_Delivery_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.DeliveryStatus.ID.Delivering
            Properties(Prefix & "Document_Edit_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.DocumentEditStatus.ID.Delivering
            Me.SetReadOnly()
            Save()
        End Sub

        ''' <summary>
        ''' Refused while any line still has open quantity; when allowed, the note becomes either
        ''' Closed or Shipping and is saved.
        ''' </summary>
        Public Sub SetStatusShipping(closeOnShipping As Boolean)
            If RequiresPackaging() Then
                Throw New LocalizableException("ItemsNotPacked", "Status can not be changed because items are not fully packed")
            End If
            If closeOnShipping Then
                Properties("SalesDocument_Edit_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.DocumentEditStatus.ID.Closed
            Else
                Properties("SalesDocument_Edit_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.DocumentEditStatus.ID.Shipping
            End If
            SetReadOnly()
            Save()
        End Sub

        <CallableAction(CallableActionMode.None)>
        Public Sub SetDeliveryStatus_Complete()
            Properties(Prefix & "Document_Delivery_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.DeliveryStatus.ID.Complete
            Me.SetReadOnly()
            Save()
        End Sub

        <CallableAction(CallableActionMode.None)>
        Public Sub CloseManually()
            Properties(Prefix & "Document_Delivery_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.DeliveryStatus.ID.Complete
            Properties(Prefix & "Document_Edit_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.DocumentEditStatus.ID.ManuallyClosed
            Me.SetReadOnly()
            Save()
        End Sub

        ''' <summary>
        ''' After the base defaults, a new note starts as not delivered and not invoiced.
        ''' </summary>
        Protected Overrides Sub SetDefaultValues()
            MyBase.SetDefaultValues()
            Properties(Prefix & "Document_Delivery_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.DeliveryStatus.ID.NotDelivered
            Properties(Prefix & "Document_Invoice_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.InvoiceStatus.ID.NotInvoiced
        End Sub
    End Class
End Namespace
