' Business object for a stock entry on a warehouse place, covering quantity splits, release to
' stock, and form rules that depend on the chosen product variant. On open, OnOpenItemInternal
' queues extra queries, and OnAfterOpen reads their tables back by the same ID-prefixed names to
' fill the variant flags and the runtime links to purchase and sales documents added in OnCreate.
' Those three variant flags drive SetReadOnly, which reruns on layout, on status changes and
' whenever UpdateProductVariantSettings reloads them. Serial numbers are checked against stored
' items while they are typed and again before saving, through a warehouse serial number service.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Global
Imports System.Runtime.InteropServices
Imports Nortavex.Business.Erp.Warehouse
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools

Namespace Warehouse
    Public Class WarehouseItem
        Inherits BusinessSuiteBase


#Region " Constructors "

        Public Sub New()
        End Sub

#End Region

#Region " Actions "

        <CallableAction(CallableActionMode.None)>
        Public Sub Split()
            ' The current quantity is the upper bound of the input dialog, and an entry of zero
            ' does nothing.
            Dim quantity As Decimal = CDec(Properties("WarehousePlaceItem_Quantity").ManagedValue)
            Dim splitQuantity As Decimal = BW2Browser.Application.InputDecimal(Me, "SplitWarehouseItem", 0D, 0D, quantity, Actions("Split").CaptionKey, Actions("Split").PictureID, Nothing)

            If splitQuantity > 0D Then
                Dim itemId As Long = ID
                ' This instance is closed and the item reopened by ID, so the split works on a
                ' freshly loaded copy rather than on the open form.
                Close()

                Dim item As WarehouseItem = CType(BW2Browser.Portal.CurrentInstance.OpenItem(itemId, Nortavex.Business.Constants.Warehouse.Objects.WarehouseItem.Id), WarehouseItem)
                Try
                    ' Both saves go into one script that begins a transaction and commits on
                    ' execute, so the new split item and the reduced original are written
                    ' together.
                    Using dbs As DBScript = BW2Browser.Portal.CurrentInstance.CreateDBScript()
                        dbs.AddBeginTransaction()
                        dbs.AddCommitAllTransactionsOnExecute()
                        ' The split copy is saved first, followed by the original with its reduced
                        ' quantity.
                        item.CreateSplitItem(splitQuantity).SaveAndCloseToDBScript(dbs, False)
                        item.SaveAndCloseToDBScript(dbs, False)
                        dbs.Execute()
                    End Using
                Finally
                    ' If the save or the execute throws, the reopened item can still be open, so
                    ' it is closed here.
                    If item IsNot Nothing AndAlso Not item.IsClosed Then
                        item.Close()
                    End If
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Copies this item and moves splitQuantity onto the copy, leaving the rest here. For
        ''' example, quantity 10 with split 3 gives a copy holding 3 and leaves this item with 7.
        ''' The split must be above zero and strictly below the quantity, so splitting off 10 of 10
        ''' throws.
        ''' </summary>
        Public Function CreateSplitItem(splitQuantity As Decimal) As WarehouseItem
            If splitQuantity <= 0D Then
                Throw New ArgumentException(String.Format("{0:f2} is an invalid quantity to split a warehouse item", splitQuantity))
            End If

            Dim quantity As Decimal = CDec(Properties("WarehousePlaceItem_Quantity").ManagedValue)
            If quantity <= splitQuantity Then
                Throw New ArgumentException(String.Format("A warehouse item cannot be split. Split quantity {0:f2} should be smaller than the item quantity {1:f2}", splitQuantity, quantity))
            End If

            Dim splitItem As WarehouseItem = CType(MyBase.CreateItemCopy(), WarehouseItem)
            splitItem.Properties("WarehousePlaceItem_Quantity").ManagedValue = splitQuantity
            ' Only the copy is returned, so the caller must save both items, as Split does, for
            ' the reduced quantity here to be stored.
            Properties("WarehousePlaceItem_Quantity").ManagedValue = quantity - splitQuantity
            Return splitItem
        End Function

        ''' <summary>
        ''' Releases an item from the status the message calls Incoming Inspection. Each guard
        ''' throws BW2CancelledException before any property changes, so a failed check leaves the
        ''' item as it was.
        ''' </summary>
        Public Sub MakeAvailableOnWarehouse()
            If CLng(Properties("WarehousePlaceItem_Status_Dimension_ID").Value) <> Portal.GetItemIDbyGUID("ec94b45b-821a-4408-bfa9-96d5b5e53a11") Then
                Throw New BW2CancelledException("The action to make a warehouse item available on warehouse can be called only on items in status [Incoming Inspection]", Nothing)
            End If

            ' Serial number, batch number and warehouse place are each demanded only when the
            ' matching variant flag, loaded by UpdateProductVariantSettings, is set.
            If CBool(Properties("ProductVariant_RequireSerialNumbers").Value) AndAlso String.IsNullOrEmpty(CStr(Properties("WarehousePlaceItem_SerialNumber").Value)) Then
                Throw New BW2CancelledException("The action to make a warehouse item available on warehouse for products with serial numbers requires a valid serial number to be set", Nothing)
            End If

            If CBool(Properties("ProductVariant_RequireChargeNumbers").Value) AndAlso String.IsNullOrEmpty(CStr(Properties("WarehousePlaceItem_BatchNumber").Value)) Then
                Throw New BW2CancelledException("The action to make a warehouse item available on warehouse for products with charges requires a valid charge number to be set", Nothing)
            End If

            If CBool(Properties("ProductVariant_WarehousePlaceManaged").Value) AndAlso CLng(Properties("WarehousePlaceItem_WarehousePlace_ID").Value) = 0 Then
                Throw New BW2CancelledException("The action to make a warehouse item available on warehouse for products with warehouse places requires a valid warehouse place to be set", Nothing)
            End If

            Properties("WarehousePlaceItem_Status_Dimension_ID").ManagedValue = "a5ae5899-5495-4934-9618-51565742b1b8"

            ' Date.MinValue means there is no in-date yet. An existing in-date is kept; otherwise
            ' it is set to a ResolveServerDate value.
            If CDate(Properties("WarehousePlaceItem_DateIn").Value) = Date.MinValue Then
                Properties("WarehousePlaceItem_DateIn").ManagedValue = New ResolveServerDate()
            End If
        End Sub

#End Region

#Region " PropertyChanged / Validate / etc "

        ''' <summary>
        ''' Request the warehouse value based of the placeid selected by the user
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="OldValue"></param>
        Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)

            Select Case sender.Name
                Case "WarehousePlaceItem_WarehousePlace_ID"
                    ' This is skipped during suppressed changes and when the place is cleared;
                    ' otherwise the warehouse is read from the chosen place's own row.
                    If Not SuppressSubRequests AndAlso Not SuppressPropertyChanged AndAlso Not sender.IsEmpty Then
                        'if the user changed the warehouse place, then warehouse will be automatically updated
                        Properties("WarehousePlaceItem_Warehouse_ID").ManagedValue = CLng(GetSQLValue("SELECT WarehousePlace_Warehouse_ID FROM terpWarehousesPlaces WHERE WarehousePlace_ID=" & sender.GetValueSQL(True)))
                    End If
                Case "WarehousePlaceItem_Warehouse_ID"
                    ' ChangingDepth 1 limits this to direct edits. When the place handler above
                    ' sets the warehouse, that change is nested, so the place just chosen is not
                    ' wiped.
                    If Not SuppressSubRequests AndAlso Not SuppressPropertyChanged AndAlso Properties.ChangingDepth = 1 Then
                        ' if the user changed the warehouse item warehouse, then warehouse place should be automatically cleared
                        Properties("WarehousePlaceItem_WarehousePlace_ID").ManagedValue = 0
                    End If
                Case "WarehousePlaceItem_ProductVariant_ID"
                    ' A new variant reloads the serial, batch and place flags, which also
                    ' reapplies the read-only rules.
                    UpdateProductVariantSettings()
                Case "WarehousePlaceItem_Status_Dimension_ID"
                    ' A status change can lock the whole item, as decided in SetReadOnly.
                    SetReadOnly()
            End Select
        End Sub


        ''' <summary>
        ''' Blocks the save by throwing when the serial number is taken, when a newly chosen place
        ''' is inactive, or when the out-date is earlier than the in-date.
        ''' </summary>
        Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
            MyBase.OnBeforeSave(Cancel)

            Dim dateProperty As BusinessProperty

            Dim serialNumber As String = Properties("WarehousePlaceItem_SerialNumber").ValueAsString
            ' An empty serial number is not checked at all.
            If Not String.IsNullOrEmpty(serialNumber) AndAlso Not IsSerialNumberAvailableForWarehouse(serialNumber) Then
                Dim message As New Nortavex.LocalizableMessage("SerialNumberIsStoredAlready", "Product with the same serial number is stored in the warehouse already: [{serialNumber}]")
                message.SetString("serialNumber", serialNumber)
                Throw New Nortavex.LocalizableException(message)
            End If

            ' Only a changed place is checked, so an item already standing on a place that later
            ' became inactive can still be saved.
            If Properties("WarehousePlaceItem_WarehousePlace_ID").HasChanged Then
                Dim SQL As String = "SELECT TOP 1 1 FROM terpWarehousesPlaces WHERE WarehousePlace_Active = 0 AND WarehousePlace_ID = " _
                        & Properties("WarehousePlaceItem_WarehousePlace_ID").ValueAsInt64
                If Portal.GetTableNoCacheUpdate(SQL).RowCount > 0 Then
                    Throw New Nortavex.LocalizableException("WarehousePlaceInactive", "Selected warehouse place is inactive.")
                End If
            End If

            dateProperty = Properties("WarehousePlaceItem_DateOut")
            ' An empty out-date passes. With in 5 March and out 4 March the save fails; equal
            ' dates pass.
            If Not dateProperty.IsEmpty AndAlso dateProperty.ValueAsDateTime < Properties("WarehousePlaceItem_DateIn").ValueAsDateTime Then
                Throw New BusinessObjects.BW2InvalidDataException(dateProperty, dateProperty.FindControl(), Nothing, GetCaptionByKey("ValidationRule_WarehousePlaceItem_DateInDateOut"))
            End If

        End Sub

        ''' <summary>
        ''' Delegates to the service resolved from the container, passing this item's ID, variant
        ''' and in-date together with the serial number.
        ''' </summary>
        Private Function IsSerialNumberAvailableForWarehouse(warehouseItemSerialNumber As String) As Boolean
            Dim serialNumberService As IWarehouseSerialNumberService = Nortavex.ContainerFactory.GetItem(Of IWarehouseSerialNumberService)()
            Return serialNumberService.IsSerialNumberAvailableForWarehouse(ID, Properties("WarehousePlaceItem_ProductVariant_ID").ValueAsInt64,
                                                                           Properties("WarehousePlaceItem_DateIn").ValueAsDateTime, warehouseItemSerialNumber)
        End Function

        ''' <summary>
        ''' Checks a typed serial number against stored items of the same variant. No match accepts
        ''' it silently. A match the service still allows only shows a warning, while a match the
        ''' service rejects cancels the new value.
        ''' </summary>
        Protected Overrides Sub OnPropertyValidate(sender As BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
            MyBase.OnPropertyValidate(sender, NewValue, cancel)
            ' A cancel from the base validation is honoured, and no further checks run.
            If cancel Then Exit Sub

            Select Case sender.Name
                Case "WarehousePlaceItem_SerialNumber"
                    If Not SuppressSubRequests AndAlso CStr(NewValue) <> "" Then

                        ' The lookup is limited to this variant, so the same serial number on
                        ' another variant does not count as a match.
                        Dim WhereSQL As String = " WarehousePlaceItem_SerialNumber=" & CDBStr(CStr(NewValue)) & " AND WarehousePlaceItem_ProductVariant_ID=" & Properties("WarehousePlaceItem_ProductVariant_ID").GetValueSQL(True)
                        Dim SQL As String = "SELECT WarehousePlaceItem_ID FROM terpWarehousesPlacesItems WHERE " & WhereSQL

                        If CLng(GetSQLValue(SQL)) <> 0 Then
                            If IsSerialNumberAvailableForWarehouse(CStr(NewValue)) Then
                                If Portal.Application.Interactive Then
                                    ' Errors while showing the hint are swallowed so they never
                                    ' block the value.
                                    Try
                                        Dim control = sender.FindControl()
                                        If control IsNot Nothing Then
                                            control.BalloonBox(GetCaptionByKey("SerialNumberWasStoredAlready"))
                                        Else
                                            Portal.Application.StartItem.MsgBox("SerialNumberWasStoredAlready")
                                        End If
                                    Catch
                                    End Try
                                End If
                                Return
                            Else
                                cancel = True
                                ' The rejection message is shown only for a visible item in an
                                ' interactive application; the cancel applies either way.
                                If Portal.Application.Interactive AndAlso Visible Then
                                    Try
                                        Dim control = sender.FindControl()
                                        If control IsNot Nothing Then
                                            control.BalloonBox(GetCaptionByKey("BW2UniqueConstraintViolation"))
                                        Else
                                            MsgBox("BW2UniqueConstraintViolation")
                                        End If
                                    Catch
                                    End Try
                                End If
                            End If
                        End If
                    End If
            End Select
        End Sub

#End Region

#Region " OnOpenItemInternal / OnAfterOpen / OnCreate / SetReadOnly "

        ''' <summary>
        ''' Runs before opening and queues three selects whose names start with the item ID.
        ''' OnAfterOpen reads them back under the same names, so both sides must keep those names in
        ''' step.
        ''' </summary>
        Public Shared Shadows Sub OnOpenItemInternal(ItemID As Long, boi As Infos.BusinessObjectInfo, dbs As DBScript)
            ' Fetches the serial, batch and place flags of the item's variant in the same round
            ' trip as the item itself.
            dbs.AddSelect(ItemID & "_ProductVariantProperties", "SELECT ProductVariant_RequireSerialNumbers, ProductVariant_RequireChargeNumbers, ProductVariant_WarehousePlaceManaged FROM terpProductsVariants JOIN terpWarehousesPlacesItems ON WarehousePlaceItem_ProductVariant_ID = ProductVariant_ID And WarehousePlaceItem_ID = " & ItemID)
            ' Each row gives a purchase document ID and the runtime property to fill. The order
            ' item's document goes to Runtime_Order_ID, and the arrival item's document to
            ' Runtime_Arrival_ID.
            dbs.AddSelect(ItemID & "_PurchaseDocuments", "SELECT PurchaseDocumentItem_PurchaseDocument_ID, CASE WHEN PurchaseDocumentItem_ID = WarehousePlaceItem_Order_PurchaseDocumentItem_ID THEN 'Runtime_Order_ID' ELSE 'Runtime_Arrival_ID' END AS DocRefPropertyName FROM terpPurchaseDocumentsItems JOIN terpWarehousesPlacesItems ON PurchaseDocumentItem_ID IN (WarehousePlaceItem_Order_PurchaseDocumentItem_ID, WarehousePlaceItem_Arrival_PurchaseDocumentItem_ID) AND WarehousePlaceItem_ID = " & ItemID)

            ' Resolves delivery note, invoice and goods issue links in the same way. A delivery
            ' note of the support request kind that has a case puts the case ID into
            ' Runtime_Case_ID instead of filling Runtime_DeliveryNote_ID.
            dbs.AddSelect(ItemID & "_SalesDocuments", "SELECT COALESCE(Case_ID, SalesDocumentItem_SalesDocument_ID), " _
                                                & "CASE WHEN SalesDocumentItem_ID = WarehousePlaceItem_DeliveryNote_SalesDocumentItem_ID THEN CASE WHEN COALESCE(Case_ID, 0) = 0 THEN 'Runtime_DeliveryNote_ID' ELSE 'Runtime_Case_ID' END " _
                                                & "WHEN SalesDocumentItem_ID = WarehousePlaceItem_Invoice_SalesDocumentItem_ID THEN 'Runtime_Invoice_ID' ELSE 'Runtime_GoodsIssue_ID' END AS DocRefPropertyName FROM terpSalesDocumentsItems " _
                                               & "JOIN terpWarehousesPlacesItems ON SalesDocumentItem_ID IN (WarehousePlaceItem_DeliveryNote_SalesDocumentItem_ID, WarehousePlaceItem_Invoice_SalesDocumentItem_ID, WarehousePlaceItem_GoodsIssue_SalesDocumentItem_ID) AND WarehousePlaceItem_ID = " & ItemID _
                                               & " LEFT JOIN terpSalesDocuments " _
                                                & "ON SalesDocument_ID = SalesDocumentItem_SalesDocument_ID AND SalesDocument_BOID = " & Nortavex.Business.Constants.Sales.Objects.SupportRequestDeliveryNote.Id _
                                                & " LEFT JOIN terpCases ON Case_DeliveryNote_SalesDocument_ID = SalesDocument_ID")
            Tools.ReflectionInfo.InvokeBaseClass()
        End Sub

        ''' <summary>
        ''' Consumes the tables queued in OnOpenItemInternal; each row's DocRefPropertyName names
        ''' the runtime property that receives the document ID from column 0.
        ''' </summary>
        Protected Overrides Sub OnAfterOpen(rs As ResultSet)
            MyBase.OnAfterOpen(rs)
            Dim t As Table = rs.GetTable(ID & "_ProductVariantProperties")
            ' Passing the preloaded table avoids a second query for the variant flags.
            UpdateProductVariantSettings(t)

            t = rs.GetTable(ID & "_PurchaseDocuments")
            For rw As Integer = 0 To t.RowCount - 1
                Properties(CStr(t.GetValue(rw, "DocRefPropertyName"))).ManagedValue = CLng(t.GetValue(rw, 0))
            Next

            t = rs.GetTable(ID & "_SalesDocuments")
            For rw As Integer = 0 To t.RowCount - 1
                Properties(CStr(t.GetValue(rw, "DocRefPropertyName"))).ManagedValue = CLng(t.GetValue(rw, 0))
            Next

        End Sub

        ''' <summary>
        ''' Adds helper properties that are not saved: the three variant flags and six runtime
        ''' document links, each link set to the object it browses to.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            ' MustNotSave keeps these values out of the item's stored data, and they are refilled
            ' on each open.
            Properties.Add("ProductVariant_RequireSerialNumbers", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True).MustNotSave = True
            Properties.Add("ProductVariant_RequireChargeNumbers", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True).MustNotSave = True
            Properties.Add("ProductVariant_WarehousePlaceManaged", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True).MustNotSave = True

            With Properties.Add("Runtime_Order_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
                .MustNotSave = True
                .BrowseGUID = Nortavex.Business.Constants.Purchase.Objects.Order.Guid
            End With

            With Properties.Add("Runtime_Arrival_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
                .MustNotSave = True
                .BrowseGUID = Nortavex.Business.Constants.Purchase.Objects.Receiving.Guid
            End With

            With Properties.Add("Runtime_DeliveryNote_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
                .MustNotSave = True
                .BrowseGUID = Nortavex.Business.Constants.Sales.Objects.DeliveryNote.Guid
            End With

            With Properties.Add("Runtime_Case_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
                .MustNotSave = True
                .BrowseGUID = Nortavex.Business.Constants.Sales.Objects.SupportRequestDeliveryNote.Guid
            End With

            With Properties.Add("Runtime_Invoice_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
                .MustNotSave = True
                .BrowseGUID = Nortavex.Business.Constants.Sales.Objects.Invoice.Guid
            End With

            With Properties.Add("Runtime_GoodsIssue_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
                .MustNotSave = True
                .BrowseGUID = Nortavex.Business.Constants.Sales.Objects.Packaging.Guid
            End With


            ' Once the item is saved (ID not 0), quantity, company, site, product, variant and
            ' in-date are locked; the out-date is locked for every item.
            If ID <> 0 Then
                Properties("WarehousePlaceItem_Quantity").ReadOnly = True
                Properties("WarehousePlaceItem_Company_ID").ReadOnly = True
                Properties("WarehousePlaceItem_CompanySite_ID").ReadOnly = True
                Properties("WarehousePlaceItem_Product_ID").ReadOnly = True
                Properties("RuntimePV_WarehousePlaceItem_ProductVariant_ID").ReadOnly = True
                Properties("WarehousePlaceItem_DateIn").ReadOnly = True
            End If
            Properties("WarehousePlaceItem_DateOut").ReadOnly = True


        End Sub

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()
            SetReadOnly()
        End Sub

        ''' <summary>
        ''' Applies field rules from the variant flags, making serial, batch and place editable and
        ''' required only when their flag is set. Errors are ignored under On Error Resume Next, and
        ''' nothing is applied while sub-requests are suppressed or the item is hidden.
        ''' </summary>
        Protected Overrides Sub SetReadOnly()
            On Error Resume Next
            MyBase.SetReadOnly()

            If SuppressSubRequests Then
                Exit Sub
            End If

            If Not Visible Then
                Exit Sub
            End If

            Dim requireSerialNumbers As Boolean = CBool(Properties("ProductVariant_RequireSerialNumbers").Value)
            Dim requireChargeNumbers As Boolean = CBool(Properties("ProductVariant_RequireChargeNumbers").Value)
            Dim requireWarehousePlaces As Boolean = CBool(Properties("ProductVariant_WarehousePlaceManaged").Value)

            With Properties("WarehousePlaceItem_SerialNumber")
                .ReadOnly = Not requireSerialNumbers
                .RequiresValue = requireSerialNumbers
                If Not requireSerialNumbers AndAlso Not .ReadOnly Then .Value = Nothing
            End With

            With Properties("WarehousePlaceItem_BatchNumber")
                .ReadOnly = Not requireChargeNumbers
                .RequiresValue = requireChargeNumbers
                If Not requireChargeNumbers AndAlso Not .ReadOnly Then .Value = Nothing
            End With

            With Properties("WarehousePlaceItem_WarehousePlace_ID")
                .ReadOnly = Not requireWarehousePlaces
                .RequiresValue = requireWarehousePlaces
                If Not requireWarehousePlaces AndAlso Not .ReadOnly Then .Value = Nothing
            End With

            ' Two fixed statuses make the entire item read-only.
            Dim statusDimension As Long = CLng(Properties("WarehousePlaceItem_Status_Dimension_ID").Value)
            If (statusDimension = Portal.GetItemIDbyGUID("68c1a029-b8ae-45bd-b2c7-ef910461b5e6")) OrElse
                (statusDimension = Portal.GetItemIDbyGUID("7b993d00-5e9e-4f58-b525-bd89c66a3ac4")) Then
                Me.ReadOnly = True
            End If
        End Sub

        ''' <summary>
        ''' Sets the three variant flags from the given table, or queries them when no table is
        ''' given and a variant is chosen. No variant, or no row found, sets all three flags to
        ''' False. It finishes with SetReadOnly so the form follows the new flags.
        ''' </summary>
        Private Sub UpdateProductVariantSettings(Optional t As Table = Nothing)

            If t Is Nothing AndAlso CLng(Properties("WarehousePlaceItem_ProductVariant_ID").Value) <> 0 Then
                t = Portal.GetTable("SELECT ProductVariant_RequireSerialNumbers, ProductVariant_RequireChargeNumbers, ProductVariant_WarehousePlaceManaged FROM terpProductsVariants WHERE ProductVariant_ID = " & CLng(Properties("WarehousePlaceItem_ProductVariant_ID").Value))
            End If

            If t IsNot Nothing AndAlso t.RowCount > 0 Then

                Properties("ProductVariant_RequireSerialNumbers").ManagedValue = CBool(t.GetValue(0, "ProductVariant_RequireSerialNumbers"))
                Properties("ProductVariant_RequireChargeNumbers").ManagedValue = CBool(t.GetValue(0, "ProductVariant_RequireChargeNumbers"))
                Properties("ProductVariant_WarehousePlaceManaged").ManagedValue = CBool(t.GetValue(0, "ProductVariant_WarehousePlaceManaged"))

            Else

                Properties("ProductVariant_RequireSerialNumbers").ManagedValue = False
                Properties("ProductVariant_RequireChargeNumbers").ManagedValue = False
                Properties("ProductVariant_WarehousePlaceManaged").ManagedValue = False

            End If

            SetReadOnly()

        End Sub

#End Region

    End Class

End Namespace
