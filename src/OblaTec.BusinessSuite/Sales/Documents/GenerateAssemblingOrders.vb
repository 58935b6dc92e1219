' Lets the user pick lines of one sales document and generate an assembling order for each picked
' line. MarkOrderedLines queries which lines may be assembled and which already have an assembling
' order, then writes that into helper columns of the item grid. OnControlEvent adds those columns
' and routes check-cell edits through the RuntimeEdit_Item_Checked property, whose changes drive
' UpdateButtonState. The menu handler collects rows whose Item_Checked is 2,
' CreateAssemblingOrders builds the orders, and the form closes. The updatingGrid and
' manipulatingCell flags keep MarkOrderedLines from running during the grid refreshes this class
' starts itself.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Portal
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global

Namespace Sales.Documents
    Public Class GenerateAssemblingOrders
        Inherits BusinessSuiteBase

        ''' <summary>
        ''' Holds SalesDocumentItem_ID values of the rows that were checked, not sales document IDs;
        ''' it is filled by the GenerateAssemblingOrders menu and cleared by both menus.
        ''' </summary>
        Protected _SelectedSalesDocumentIds As New List(Of Long)

        Public ReadOnly Property SelectedSalesDocumentIds As List(Of Long)
            Get
                Return _SelectedSalesDocumentIds
            End Get

        End Property

        ''' <summary>
        ''' Registers the editor property for the check cell and the sales document ID the whole
        ''' form works on. The generate menu starts disabled and is only enabled by
        ''' UpdateButtonState once a row counts as checked.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            Properties.Add("RuntimeEdit_Item_Checked", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            Properties.Add("Runtime_SalesDocument_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True)
            Menus.Add("GenerateAssemblingOrders", "GenerateAssemblingOrders", "disk", "")
            Menus("GenerateAssemblingOrders").Enabled = False
            Menus.Add("Close", "Close")
        End Sub

        Protected Overrides Sub OnFillToolBar()
            MyBase.OnFillToolBar()
            Host.ToolBar.Add(Menus("GenerateAssemblingOrders"), True)
            Host.ToolBar.AddSeparator()
            Host.ToolBar.Add(Menus("Close"), True)
            Host.ToolBar.AddSeparator()
        End Sub

        ''' <summary>
        ''' WithEvents is what lets GridDataRefreshedHandler use Handles; the field is only set in
        ''' OnLayout, so CreateAssemblingOrders depends on layout having run.
        ''' </summary>
        Private WithEvents tgSalesDocumentItems As TreeGrid
        ''' <summary>
        ''' Set while MarkOrderedLines runs, so that its own RefreshDataLocal call does not re-enter
        ''' it through DataRefreshed.
        ''' </summary>
        Private updatingGrid As Boolean = False
        ''' <summary>
        ''' Set while a single check cell is being refreshed, so that MarkOrderedLines does not
        ''' overwrite Item_Checked and wipe the user's choices.
        ''' </summary>
        Private manipulatingCell As Boolean = False

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()
            tgSalesDocumentItems = Host.Control("TGSalesDocumentItems")
        End Sub

        ''' <summary>
        ''' Only edits of the check-cell editor property matter here; the new and old values tell
        ''' UpdateButtonState whether one row was just checked or unchecked.
        ''' </summary>
        Protected Overrides Sub OnPropertyChanged(sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)
            If sender.Name = "RuntimeEdit_Item_Checked" Then
                UpdateButtonState(CBool(sender.Value), CBool(OldValue))
            End If
        End Sub

        ''' <summary>
        ''' Called with no arguments, it starts at 0 and enables the menu if any row holds 2. A
        ''' False to True change gives +1 and enables at once without scanning. A True to False
        ''' change starts at -1, so two rows with value 2 are needed to get above 0: the first
        ''' brings it to 0, the second to 1 and ends the loop.
        ''' </summary>
        Protected Sub UpdateButtonState(Optional currentCheckEdit As Boolean = False, Optional oldCheckEdit As Boolean = False)

            'Determines the variation of checked SDIs: +1 one more SDI is checked, 0 - no change, -1 one less SDI got checked
            Dim variation As Integer = 0

            'Nothing is checked
            If Not currentCheckEdit Then
                'if oldCheckEdit = True, it means that the button was unchecked and the oldValue of this checkEdit was True (checked) => we want to count -1
                If oldCheckEdit Then
                    variation = -1
                End If
            End If
            'Something is checked
            If currentCheckEdit Then
                'if oldCheckEdit = False, it means that the button was newly checked and the oldValue of this checkEdit was False (unchecked) => we want to count +1
                If Not oldCheckEdit Then
                    variation = 1
                End If
            End If

            'Variation of checked SDIs is not positive, so the checked SDIs in the grid have to be counted
            If variation <= 0 Then
                Dim salesDocumentItemsGrid As TreeGrid = Host.Control("TGSalesDocumentItems")
                For c As Integer = 0 To salesDocumentItemsGrid.InnerTable.RowCount - 1
                    'item is checked
                    If CInt(salesDocumentItemsGrid.InnerTable.GetValue(c, "Item_Checked")) = 2 Then
                        variation += 1
                        If variation > 0 Then
                            'since the variation of checked SDIs controls whether the button is enabled or disabled, we only needed to figure out if variation > 0 and then break the loop to increase speed.
                            Exit For
                        End If
                    End If
                Next
            End If
            'whether the button gets enabled or disabled is only controlled by the variation of checked SDIs.
            Menus("GenerateAssemblingOrders").Enabled = variation > 0
        End Sub

        ''' <summary>
        ''' Runs only for refreshes not started by this class, so that a reload from outside gets
        ''' its checkable, read-only and check values recalculated.
        ''' </summary>
        Private Sub GridDataRefreshedHandler(sender As TreeGrid) Handles tgSalesDocumentItems.DataRefreshed
            If Not updatingGrid AndAlso Not manipulatingCell Then
                MarkOrderedLines(sender)
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds the three helper columns for every grid row from the database, then refreshes
        ''' the grid locally. The Finally block clears updatingGrid even if the query or a SetValue
        ''' throws, so later refreshes are not blocked for good.
        ''' </summary>
        Private Sub MarkOrderedLines(sender As TreeGrid)
            Try
                'Locks the event
                updatingGrid = True

                Dim allowedProductsBillOfMaterialGuid As Long = Portal.GetItemIDbyGUID("3f7ad2d2-8d4e-4cd6-9d1c-99c27f3166e6")
                Dim partListingBillOfMaterialId As Long = Portal.GetItemIDbyGUID("2302B62E-6A2E-4D5C-B2DE-599054C823E8")
                ' The IDs below come from the platform by GUID; the second one filters which item
                ' type (SalesDocumentItem_BOID) is considered.
                Dim salesDocumentId As Long = Properties("Runtime_SalesDocument_ID").Value

                Dim sql As String
                ' One row per sales document item: MAX picks the product's bill of material only
                ' if it allows assembling, and collapses several assembling documents linked to
                ' the same item into one ID. Items left out of the sum or marked as options are
                ' excluded, so they can never become checkable.
                sql = "SELECT SalesDocumentItem_ID, MAX(BillOfMaterial_ID) AS BillOfMaterial_ID, MAX(AssemblingDocument_ID) AS AssemblingDocument_ID FROM terpSalesDocumentsItems"
                sql &= " LEFT OUTER JOIN twofBillOfMaterials ON SalesDocumentItem_Product_ID = BillOfMaterial_ID AND BillOfMaterial_AllowsAssembling = 1"
                sql &= " LEFT OUTER JOIN twofAssemblingDocuments ON SalesDocumentItem_ID = AssemblingDocument_SalesDocumentItem_ID"
                sql &= " WHERE SalesDocumentItem_SalesDocument_ID = " & salesDocumentId & " "
                sql &= " AND SalesDocumentItem_BOID = " & partListingBillOfMaterialId & " "
                sql &= " AND SalesDocumentItem_IncludeInSum = 1 "
                sql &= " AND (SalesDocumentItem_IsOption IS NULL OR SalesDocumentItem_IsOption <> 1) "
                sql &= " GROUP BY SalesDocumentItem_ID"

                Dim SDItemsAllowedBoms As Table = Portal.GetTable(sql)

                Dim AssemblingSalesDocumentItemIDs As New List(Of Long)
                Dim AllowedSalesDocumentItemIDs As New List(Of Long)

                If Not SDItemsAllowedBoms Is Nothing Then
                    'Filling list with Ids of allowed SDIs / already processed SDIs
                    For r As Integer = 0 To SDItemsAllowedBoms.RowCount - 1
                        ' A zero bill of material ID means the product has no assembling bill of
                        ' material, so the item is left out of both lists.
                        Dim bomId As Long = SDItemsAllowedBoms.GetValue(r, "BillOfMaterial_ID")
                        Dim assemblingDocumentId As Long = SDItemsAllowedBoms.GetValue(r, "AssemblingDocument_ID")
                        'If the SDI has an allowed BOM product
                        If bomId <> 0 Then

                            Dim sdiId As Long = SDItemsAllowedBoms.GetValue(r, "SalesDocumentItem_ID")
                            'Adding the SDI to the list of SDIs that are allowed to be assembled
                            AllowedSalesDocumentItemIDs.Add(sdiId)

                            'if assemblingDocumentId <>0 It means the SDI is already processed.
                            If assemblingDocumentId <> 0 Then
                                ' An item is taken as already processed only if it is also
                                ' allowed, so AssemblingSalesDocumentItemIDs is always a subset of
                                ' AllowedSalesDocumentItemIDs.
                                AssemblingSalesDocumentItemIDs.Add(sdiId)
                            End If
                        End If
                    Next
                End If

                Dim itemsTable As Table = sender.InnerTable
                ' Grid rows that are missing from the query result end up not checkable, not
                ' read-only, with Item_Checked 0.
                If Not itemsTable Is Nothing AndAlso itemsTable.RowCount > 0 Then

                    For c As Integer = 0 To itemsTable.RowCount - 1
                        Dim salesDocumentItemId As Long = itemsTable.GetValue(c, "SalesDocumentItem_ID")

                        'Boolean that tells whether the SDI is allowed to be sent for assembling.
                        Dim salesDocumentItemAllowedToBeAssembled As Boolean = AllowedSalesDocumentItemIDs.Contains(salesDocumentItemId)
                        'Item_Checkable controls whether the checkEdit can be used.
                        itemsTable.SetValue(c, "Item_Checkable", salesDocumentItemAllowedToBeAssembled)

                        'Boolean that tells whether this SDI has already been sent to assembling or not
                        Dim salesDocumentItemAlreadyProcessed As Boolean = salesDocumentItemAllowedToBeAssembled AndAlso AssemblingSalesDocumentItemIDs.Contains(salesDocumentItemId)
                        ' Read-only rows are refused by the BeforeEditCell branch in
                        ' OnControlEvent, so an item that already has an assembling order cannot
                        ' be checked again.
                        itemsTable.SetValue(c, "Item_Readonly", salesDocumentItemAlreadyProcessed)

                        Dim salesDocumentItemIgnore As Boolean = False
                        'Printing different checkEdit image for different cases
                        itemsTable.SetValue(c, "Item_Checked", IIf(salesDocumentItemAllowedToBeAssembled, IIf(salesDocumentItemIgnore, 2, 1), 0))
                    Next
                End If

                ' Grid events are switched off before the local refresh so that pushing the new
                ' values back does not start another round of grid events.
                sender.IgnoreEvents = True
                sender.RefreshDataLocal()
            Finally
                'Allows call another time
                updatingGrid = False
            End Try
        End Sub


        ''' <summary>
        ''' Both menus close the form; Close also clears the selection so no item IDs stay behind in
        ''' SelectedSalesDocumentIds.
        ''' </summary>
        Protected Overrides Sub OnMenuItemClick(Key As String, button As System.Windows.Forms.MouseButtons)
            MyBase.OnMenuItemClick(Key, button)
            If Key = "GenerateAssemblingOrders" Then
                ' The selection is rebuilt from the grid each time, so only rows holding 2 at the
                ' moment of the click are used.
                _SelectedSalesDocumentIds.Clear()

                Dim salesDocumentItemsGrid As TreeGrid = Host.Control("TGSalesDocumentItems")
                For c As Integer = 0 To salesDocumentItemsGrid.InnerTable.RowCount - 1
                    If CInt(salesDocumentItemsGrid.InnerTable.GetValue(c, "Item_Checked")) = 2 Then
                        'c has to be de SalesDocumentItem_ID of Table to be used for the generation of AssemblingOrders of all products
                        Dim SalesDocumentItem_ID As Long = salesDocumentItemsGrid.InnerTable.GetValue(c, "SalesDocumentItem_ID")
                        _SelectedSalesDocumentIds.Add(SalesDocumentItem_ID)
                    End If
                Next

                ' The form closes even if some orders failed, because CreateAssemblingOrders
                ' reports each failure in a message box instead of throwing.
                CreateAssemblingOrders()
                Me.Close()
            End If

            If Key = "Close" Then
                _SelectedSalesDocumentIds.Clear()
                Me.Close()
            End If
        End Sub

        ''' <summary>
        ''' Reads the header fields once from the sales document, then creates one assembling order
        ''' per selected item and copies the header and line data onto it. An error on one item is
        ''' shown and the loop goes on with the next item.
        ''' </summary>
        Private Sub CreateAssemblingOrders()
            If _SelectedSalesDocumentIds.Count = 0 Then
                Exit Sub
            End If

            Dim salesDocumentId As Long = Properties("Runtime_SalesDocument_ID").Value

            Dim salesDocument As BusinessItem = Nothing
            Dim accountId As Long = 0
            Dim accountContactId As Long = 0
            Dim salesDocumentCompanyId As Long = 0
            Dim salesDocumentCompanySiteId As Long = 0
            Dim projectId As Long = 0
            Dim salesDocumentSubject As String = Nothing

            Try
                ' The document is opened read-only just to copy its values, and the Finally block
                ' closes it even if reading a property throws.
                salesDocument = OpenItem(salesDocumentId, BusinessItem.OpenStyle.OpenReadOnly)
                accountId = salesDocument.Properties("SalesDocument_Account_ID").Value
                accountContactId = salesDocument.Properties("SalesDocument_AccountContact_ID").Value
                projectId = salesDocument.Properties("SalesDocument_Project_ID").Value
                salesDocumentSubject = salesDocument.Properties("SalesDocument_Subject").Value
                salesDocumentCompanyId = salesDocument.Properties("SalesDocument_Company_ID").Value
                salesDocumentCompanySiteId = salesDocument.Properties("SalesDocument_CompanySite_ID").Value

            Finally
                If Not salesDocument Is Nothing Then salesDocument.Close()
            End Try

            For i As Integer = 0 To _SelectedSalesDocumentIds.Count - 1
                Dim billOfMaterial As BusinessSuite.Products.BillOfMaterial = Nothing
                Try
                    ' Looks up the grid row by item ID; if the grid no longer holds the item, that
                    ' item is skipped without any message.
                    Dim tgSDIRow As Integer = tgSalesDocumentItems.InnerTable.GetRowIndex(_SelectedSalesDocumentIds(i), "SalesDocumentItem_ID")
                    If tgSDIRow >= 0 Then
                        Dim productId As Long = tgSalesDocumentItems.InnerTable.GetValue(tgSDIRow, "SalesDocumentItem_Product_ID")
                        ' A line without a product is reported through the Catch below, and the
                        ' other items are still processed.
                        If productId = 0 Then Throw New ArgumentException("Product should be defined for the order line in order to generate an assembling order from it!")

                        billOfMaterial = CType(OpenItem(productId, BusinessItem.OpenStyle.OpenReadOnly), BusinessSuite.Products.BillOfMaterial)

                        Dim quantity As Decimal = tgSalesDocumentItems.InnerTable.GetValue(tgSDIRow, "SalesDocumentItem_Quantity")
                        ' The order is generated from the bill of material, the line quantity and
                        ' the document's company and site; the returned ID is then opened for
                        ' write to add the sales context.
                        Dim assemblingDocumentId As Long = BusinessSuite.Products.AssemblingDocument.GenerateAssemblingOrder(billOfMaterial, quantity, salesDocumentCompanyId, salesDocumentCompanySiteId)

                        Dim assemblingDocument As BusinessItem = Nothing
                        Try
                            assemblingDocument = CurrentInstance.OpenItem(assemblingDocumentId, BusinessItem.OpenStyle.OpenForWrite)
                            assemblingDocument.Properties("AssemblingDocument_Account_ID").Value = accountId
                            assemblingDocument.Properties("AssemblingDocument_AccountContact_ID").Value = accountContactId
                            assemblingDocument.Properties("AssemblingDocument_Project_ID").Value = projectId
                            assemblingDocument.Properties("AssemblingDocument_Subject").Value = salesDocumentSubject
                            assemblingDocument.Properties("AssemblingDocument_SalesDocumentItem_ID").Value = CLng(tgSalesDocumentItems.InnerTable.GetValue(tgSDIRow, "SalesDocumentItem_ID"))
                            assemblingDocument.Properties("AssemblingDocument_Warehouse_ID").Value = CLng(tgSalesDocumentItems.InnerTable.GetValue(tgSDIRow, "SalesDocumentItem_Warehouse_ID"))
                            ' CDate throws if the line has no usable target delivery date; the
                            ' Catch then shows the error, and the generated order keeps only the
                            ' fields set before this one.
                            assemblingDocument.Properties("AssemblingDocument_DateDue").Value = CDate(tgSalesDocumentItems.InnerTable.GetValue(tgSDIRow, "SalesDocumentItem_TargetDeliveryDate"))
                            assemblingDocument.SaveAndClose()
                        Finally
                            ' SaveAndClose closes the item on success, so this Close only runs
                            ' when saving or an assignment failed.
                            If Not assemblingDocument Is Nothing AndAlso Not assemblingDocument.IsClosed Then assemblingDocument.Close()
                        End Try
                    End If

                Catch ex As Exception
                    MsgBox(ex.Message, "Error")
                Finally
                    ' The bill of material is opened per item and closed here whether or not the
                    ' order was created.
                    If Not billOfMaterial Is Nothing AndAlso Not billOfMaterial.IsClosed Then billOfMaterial.Close()
                End Try
            Next
        End Sub

        Protected Overrides Sub OnControlEvent(sender As OblaTec.BW2Browser.Forms.Control, e As OblaTec.BW2Browser.Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)

            Select Case sender.Name
                Case "TGSalesDocumentItems"
                    Dim itemsGrid As TreeGrid = sender
                    Select Case e.Name
                        ' Only the Item_Checked column of rows that are not read-only gets an
                        ' editor. Rows holding 1 or 2 get the runtime boolean property loaded with
                        ' the current state (2 becomes True). Every other cell gets no editor, and
                        ' the property is reset to False.
                        Case "BeforeEditCell"
                            Dim beforeEC As TreeGrid.BeforeEditCell = e

                            'Item_Readonly from table tells whether the SDI was already processed
                            Dim isReadonly As Boolean = itemsGrid.InnerTable.GetValue(beforeEC.RowIndex, "Item_Readonly")
                            If beforeEC.ColumnName = "Item_Checked" AndAlso Not isReadonly Then
                                Dim oldCheckEditValue As Integer = itemsGrid.InnerTable.GetValue(beforeEC.RowIndex, beforeEC.ColumnName)
                                If oldCheckEditValue = 1 OrElse oldCheckEditValue = 2 Then
                                    Properties("RuntimeEdit_Item_Checked").Value = (oldCheckEditValue = 2)
                                    beforeEC.EditProperty = Properties("RuntimeEdit_Item_Checked")
                                Else
                                    beforeEC.EditProperty = Nothing
                                    Properties("RuntimeEdit_Item_Checked").Value = False
                                End If
                            Else
                                beforeEC.EditProperty = Nothing
                                Properties("RuntimeEdit_Item_Checked").Value = False
                            End If
                            ' Marking the event handled stops the grid from using its own editor
                            ' for the cell.
                            beforeEC.Handled = True

                        ' Takes the value from the editor property, maps True to 2 and False to 1
                        ' on the grid row, and keeps the change local without saving. Resetting
                        ' the property to False afterwards leaves it ready for the next edit.
                        Case "BeforeStopEdit"
                            Dim bse As TreeGrid.BeforeStopEdit = e
                            Dim newCheckEditValue As Object = bse.EditProperty.Value
                            bse.EditProperty = Nothing
                            'Always reset to False
                            Properties("RuntimeEdit_Item_Checked").Value = False

                            bse.Handled = True
                            'Not saving, only modifying the new checkEdit value
                            Dim selectedRowIndex As Integer = itemsGrid.InnerTable.GetRowIndex(bse.ID, itemsGrid.IDColumn)

                            'Re-set stopedit value (this time taking it from an underneath editproperty (real)
                            itemsGrid.InnerTable.SetValue(selectedRowIndex, "Item_Checked", IIf(CBool(newCheckEditValue), 2, 1))

                            Try
                                'This code is set in a try->finally block so that before the next line of code is executed, atservergetcontent will be invoked with manipulatingCell = True
                                manipulatingCell = True
                                ' The local refresh raises DataRefreshed; manipulatingCell makes
                                ' GridDataRefreshedHandler skip MarkOrderedLines, which would
                                ' otherwise set Item_Checked back to 1 or 0.
                                itemsGrid.RefreshDataLocal()
                            Finally
                                'So that afterwards the code can run smoothly in case of custom datarefresh
                                manipulatingCell = False
                            End Try

                        Case "RefreshingData"
                            Dim itGrid As Table = CType(e, TreeGrid.RefreshingData).Table
                            ' The three helper columns are added together, so checking for
                            ' Item_Checked alone is enough to add them only once per table. The
                            ' empty ValueFormat keeps the raw 0, 1 or 2 value.
                            If Not itGrid.Columns.Exists("Item_Checked") Then
                                itGrid.Columns.Add("Item_Checkable", DataTypeEnum.tBoolean)
                                itGrid.Columns.Add("Item_Readonly", DataTypeEnum.tBoolean)
                                itGrid.Columns.Add("Item_Checked", DataTypeEnum.tInteger).ValueFormat = ""
                            End If

                            'Updates state of button if necessary after (unblock) a checkbox
                            UpdateButtonState()
                    End Select
            End Select
        End Sub

        ''' <summary>
        ''' Only changes to the sales document this form shows are handled; invalidating the grid
        ''' makes it load the items again.
        ''' </summary>
        Protected Overrides Sub OnServerEventItemUpdated(ByVal ItemID As System.Int64, ByVal boi As OblaTec.BW2Browser.Infos.BusinessObjectInfo)
            If CLng(Properties("Runtime_SalesDocument_ID").Value) = ItemID Then
                Dim itemsGrid As TreeGrid = Host.Control("TGSalesDocumentItems")
                If Not itemsGrid Is Nothing Then
                    itemsGrid.InvalidateData()
                End If
            End If
        End Sub

        ''' <summary>
        ''' If the sales document this form shows is deleted, the form closes, since there is
        ''' nothing left to generate orders from.
        ''' </summary>
        Protected Overrides Sub OnServerEventItemDeleted(ByVal ItemID As System.Int64, ByVal boi As OblaTec.BW2Browser.Infos.BusinessObjectInfo)
            If CLng(Properties("Runtime_SalesDocument_ID").Value) = ItemID Then
                Me.Close()
            End If
        End Sub

    End Class
End Namespace
