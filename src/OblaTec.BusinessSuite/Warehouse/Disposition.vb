' Collects disposition parameters for a product variant and a target date, and shows stock
' quantities per warehouse. When the variant or target date changes, several grids on the host are
' refreshed. When the warehouse grid finishes loading, one stored-procedure call is built for each
' warehouse row, plus a final call with no warehouse that gives the total. These calls run as one
' batch, and each result is parsed into ProductAmounts and written back into the matching row. A
' second class limits packing-proposal selection to the packing item's warehouse by extending its
' SQL restriction.
Imports OblaTec.BW2Browser.Infos.PropertyInfo
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Global
Imports Nortavex.Business.Constants
Imports Nortavex.Business

Namespace Warehouse
    Public Class Disposition
        Inherits BusinessSuiteBase

        ''' <summary>
        ''' The variant property name is looked up in several places, so all of them use this
        ''' constant.
        ''' </summary>
        Private Const ProductVariantPropertyName = "Runtime_ProductVariant_ID"

#Region "Control Access"
        ''' <summary>
        ''' Declared WithEvents so that its DataRefreshed event reaches
        ''' CalculateQuantiesOnWarehouses once OnLayout has assigned the grid.
        ''' </summary>
        Private WithEvents tgWarehouseInfo As TreeGrid = Nothing

#End Region


        Public Sub New()
            MyBase.New()

        End Sub

#Region "Object People"

#End Region

#Region "Class Overridables"

        ''' <summary>
        ''' Registers the runtime inputs used by the calculation. The variant browses the
        ''' product-variant group and is required, and the target date starts at today.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            With Properties.Add(ProductVariantPropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tGUID, True, ContentType.ctNormal, 0)
                .BrowseGUID = Nortavex.Business.Constants.Products.Groups.ProductVariants.Guid
                .RequiresValue = True
            End With
            With Properties.Add("Runtime_TargetDate", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, True, ContentType.ctNormal, 0)

                .Value = Date.Today
                .RequiresValue = True
            End With

            ' Fixed to today when the object is created, and used as the start of every
            ' calculation window.
            Properties.Add("Runtime_CurrentDate", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, True, ContentType.ctNormal, 0).Value = Date.Now.Date

            ' This spelling must match the lookup in CalculateQuantiesOnWarehouses, or the
            ' required quantity is read from a different property.
            Properties.Add("Runtime_TargertQuantity", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, ContentType.ctNormal, 0)
            Properties.Add("Runtime_Warehouse_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tGUID, True, ContentType.ctNormal, 0)
            Properties.Add("Runtime_Exclude_SalesDocumentItem_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tGUID, True, ContentType.ctNormal, 0)
        End Sub

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()
            ' The grid is bound only after layout, so the quantity handler cannot run before the
            ' host controls exist.
            tgWarehouseInfo = Me.Host.Control("TGWarehouseInfo")
        End Sub

        Protected Overrides Sub OnLayoutComplete()
            MyBase.OnLayoutComplete()
            ' Needs the host's assembling grid, so it runs here rather than in OnCreate.
            ChangeAssemblingDocumentPageVisibility()
        End Sub

        Protected Overrides Sub OnPropertyValidate(sender As BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
            MyBase.OnPropertyValidate(sender, NewValue, cancel)
            ' Clamps a past target date to today before it is stored, so the window end never lies
            ' before the current date, e.g. yesterday becomes today.
            If sender.Name = "Runtime_TargetDate" Then
                If CDate(NewValue) < Date.Now.Date Then
                    NewValue = Date.Now.Date
                End If
            End If
        End Sub

        Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)
            ' The Host check skips all refreshing when no host is attached, because every step
            ' below looks up controls on it.
            If (sender.Name = ProductVariantPropertyName Or sender.Name = "Runtime_TargetDate") AndAlso Me.Host IsNot Nothing Then
                'refresh the tables
                ChangeAssemblingDocumentPageVisibility()
                TryRefreshGrid("TGPurchaseDocumentItems")
                TryRefreshGrid("TGSalesDocumentItems")
                ' Refreshing this grid raises DataRefreshed, which recalculates the warehouse
                ' quantities.
                TryRefreshGrid("TGWarehouseInfo")
                TryRefreshGrid("TGAssemblingDocuments")
                TryRefreshGrid("TGAssemblingDocumentsItems")
            End If

        End Sub

        ''' <summary>
        ''' Grids missing from the layout are skipped, so a layout may contain any subset of these
        ''' names.
        ''' </summary>
        Private Sub TryRefreshGrid(gridName As String)
            Dim tg As TreeGrid = Me.Host.Control(gridName)
            If tg IsNot Nothing Then
                tg.RefreshData()
            End If

        End Sub

#End Region

#Region "object methods"

        ''' <summary>
        ''' The assembling page is shown only when the variant's item belongs to the
        ''' bill-of-materials object. A zero variant hides it without any portal lookup, because
        ''' AndAlso short-circuits.
        ''' </summary>
        Private Sub ChangeAssemblingDocumentPageVisibility()
            Dim pvid = Properties(ProductVariantPropertyName).ValueAsInt64
            Dim isAssembly = pvid <> 0 AndAlso Portal.GetItemBOID(pvid) = Nortavex.Business.Constants.Products.Objects.BillOfMaterials.Id
            Dim tg As TreeGrid = Me.Host.Control("TGAssemblingDocuments")
            If tg IsNot Nothing Then tg.Page.Visible = isAssembly
        End Sub


#End Region

        Private Sub CalculateQuantiesOnWarehouses(sender As TreeGrid) Handles tgWarehouseInfo.DataRefreshed
            ' The flag stops re-entry while the grid is being rewritten, and Finally clears it
            ' even if the batch query throws.
            If Not tgWarehouseInfo.IgnoreRefresh Then
                Try
                    tgWarehouseInfo.IgnoreRefresh = True
                    Dim tWarehouseInfo = tgWarehouseInfo.InnerTable
                    If tWarehouseInfo IsNot Nothing AndAlso tWarehouseInfo.RowCount > 0 Then
                        Dim fromDate = (Properties("Runtime_CurrentDate").ValueAsDateTime.Date)
                        Dim endDate = Properties("Runtime_TargetDate").ValueAsDateTime.Date
                        Dim pvid = Properties(ProductVariantPropertyName).ValueAsInt64
                        Dim requiredQ = Properties("Runtime_TargertQuantity").ValueAsDecimal

                        ' Zero means nothing is excluded and becomes NULL in the command.
                        Dim salesDocItmIdToExclude As Long = Properties("Runtime_Exclude_SalesDocumentItem_ID").ValueAsInt64

                        Dim sqlCommands As New List(Of String)
                        For i = 0 To tWarehouseInfo.RowCount - 1
                            Dim warehouseId = CLng(tWarehouseInfo.GetValue(i, "Warehouse_ID"))
                            ' Rows without a warehouse ID get no command.
                            If warehouseId <> 0 Then
                                sqlCommands.Add(GetCalculateStockItemAvailabilitySqlCommandText(fromDate, endDate, pvid, warehouseId, salesDocItmIdToExclude, requiredQ))
                            End If
                        Next
                        'the last one is also the sum
                        sqlCommands.Add(GetCalculateStockItemAvailabilitySqlCommandText(fromDate, endDate, pvid, 0, salesDocItmIdToExclude, requiredQ))
                        ' Adds the row that receives the all-warehouse total. For example, 3
                        ' warehouse rows give 4 commands, so a fourth row is appended and result i
                        ' then fills row i.
                        If sqlCommands.Count > tWarehouseInfo.RowCount Then tWarehouseInfo.Rows.Add(1)
                        ' All commands go out in one call, and the results come back in the same
                        ' order as the commands.
                        Dim tables = Portal.GetTables(sqlCommands.ToArray)
                        For i As Integer = 0 To tWarehouseInfo.RowCount - 1
                            Dim tbResult As Tools.Table = tables(i)
                            Dim productAmounts = New ProductAmounts(tbResult)

                            tWarehouseInfo.SetValue(i, "Stock_Quantity", productAmounts.AvailableQuantity)
                            tWarehouseInfo.SetValue(i, "Ordered_Quantity", productAmounts.OrderedQuantity)
                            tWarehouseInfo.SetValue(i, "Sold_Quantity", productAmounts.SoldQuantity)
                            tWarehouseInfo.SetValue(i, "Ordered_Quantity", productAmounts.OrderedQuantity)
                            tWarehouseInfo.SetValue(i, "Forecasted_Quantity", productAmounts.ForecastedQuantity)

                            tWarehouseInfo.SetValue(i, "OpenEnd_Sold_Quantity", productAmounts.OpenEndSoldQuantity)
                            tWarehouseInfo.SetValue(i, "OpenEnd_Ordered_Quantity", productAmounts.OpenEndOrderedQuantity)
                            tWarehouseInfo.SetValue(i, "OpenEnd_Forecasted_Quantity", productAmounts.OpenEndForecastedQuantity)

                            ' Without a required quantity, no date or delivery flag is computed.
                            ' Otherwise delivery is possible when the forecast reaches the
                            ' requirement: available 10, ordered 5, sold 8 gives a forecast of 7,
                            ' so 7 yields 1 and 8 yields 0.
                            If requiredQ > 0 Then
                                tWarehouseInfo.SetValue(i, "EarliestAvailable_Date", productAmounts.EarliestAvailableDate)
                                tWarehouseInfo.SetValue(i, "CanBeDelivered", If(productAmounts.ForecastedQuantity < requiredQ, 0, 1))
                            Else
                                tWarehouseInfo.SetValue(i, "EarliestAvailable_Date", Nothing)
                                tWarehouseInfo.SetValue(i, "CanBeDelivered", 0)
                            End If
                            tWarehouseInfo.SetValue(i, "NegativeAvailable_Quantity", productAmounts.NegativeAvailableAmount)
                            tWarehouseInfo.SetValue(i, "NegativeAvailable_Date", productAmounts.NegativeAvailableDate)

                        Next
                        ' Redisplays the written values from the local table without querying
                        ' again.
                        tgWarehouseInfo.RefreshDataLocal()
                    End If

                Finally
                    tgWarehouseInfo.IgnoreRefresh = False
                End Try

            End If
        End Sub

        ''' <summary>
        ''' Holds one procedure result. A missing or empty table leaves every amount at zero and
        ''' every date at its default.
        ''' </summary>
        Public Class ProductAmounts
            Public AvailableQuantity As Decimal
            ''' <summary>
            ''' Quantity expected at the window end: stock plus incoming orders minus sales.
            ''' </summary>
            Public ReadOnly Property ForecastedQuantity As Decimal
                Get
                    Return AvailableQuantity + OrderedQuantity - SoldQuantity
                End Get
            End Property
            Public OrderedQuantity As Decimal
            Public SoldQuantity As Decimal
            ''' <summary>
            ''' Same formula with the open-end ordered and sold amounts, and the same available
            ''' stock.
            ''' </summary>
            Public ReadOnly Property OpenEndForecastedQuantity As Decimal
                Get
                    Return AvailableQuantity + OpenEndOrderedQuantity - OpenEndSoldQuantity
                End Get
            End Property
            Public OpenEndOrderedQuantity As Decimal
            Public OpenEndSoldQuantity As Decimal
            'Availability
            Public EarliestAvailableAmount As Decimal
            Public EarliestAvailableDate As Date
            Public NegativeAvailableAmount As Decimal
            Public NegativeAvailableDate As Date

            ''' <summary>
            ''' Reads only the first row, so the column names must match the procedure's result set.
            ''' </summary>
            Public Sub New(tb As Tools.Table)
                If tb IsNot Nothing AndAlso tb.RowCount > 0 Then
                    AvailableQuantity = CDec(tb.GetValue(0, "available"))
                    OrderedQuantity = CDec(tb.GetValue(0, "ordered"))
                    SoldQuantity = CDec(tb.GetValue(0, "sold"))
                    OpenEndOrderedQuantity = CDec(tb.GetValue(0, "openEndOrdered"))
                    OpenEndSoldQuantity = CDec(tb.GetValue(0, "openEndsold"))
                    EarliestAvailableAmount = CDec(tb.GetValue(0, "earliestAvailable"))
                    EarliestAvailableDate = CDate(tb.GetValue(0, "earliestAvailableDate"))
                    NegativeAvailableAmount = CDec(tb.GetValue(0, "negativeAvailable"))
                    NegativeAvailableDate = CDate(tb.GetValue(0, "negativeAvailableDate"))
                End If
            End Sub
        End Class

        ''' <summary>
        ''' Runs a single calculation through the current portal instance, without needing a grid or
        ''' a Disposition instance.
        ''' </summary>
        Public Shared Function CalculateAmounts(fromDate As Date, endDate As Date, pvid As Long, warehouseId As Long, salesDocItemToExcludeId As Long, requiredQuantity As Decimal) As ProductAmounts

            Dim sql = GetCalculateStockItemAvailabilitySqlCommandText(fromDate, endDate, pvid, warehouseId, salesDocItemToExcludeId, requiredQuantity)
            Dim tb = BW2Browser.Portal.CurrentInstance.GetTable(sql)
            Return New ProductAmounts(tb)
        End Function

        ''' <summary>
        ''' Arguments are positional: variant, warehouse, excluded item, start date, end date,
        ''' quantity. A zero warehouse becomes NULL, which the grid uses for the total. For example,
        ''' pvid 42 with no warehouse and no exclusion gives "exec
        ''' CYRIVO_CalculateStockItemAvailability 42, NULL, NULL, ..." followed by the two dates and
        ''' the quantity.
        ''' </summary>
        Private Shared Function GetCalculateStockItemAvailabilitySqlCommandText(fromDate As Date, endDate As Date, pvid As Long, warehouseId As Long, salesDocItemToExcludeId As Long, requiredQuantity As Decimal) As String
            Return "exec CYRIVO_CalculateStockItemAvailability " & pvid & ", " &
                    If(warehouseId <> 0, warehouseId.ToString, "NULL") & ", " &
                    If(salesDocItemToExcludeId <> 0, salesDocItemToExcludeId.ToString, "NULL") & ", " &
                    BusinessProperty.GetTimeStamp(fromDate, DateFormat.ShortDate) & ", " &
                    BusinessProperty.GetTimeStamp(endDate, DateFormat.ShortDate) & ", " & CDBStr(requiredQuantity)
        End Function
    End Class

    ''' <summary>
    ''' Packing proposal whose confirmation dialog offers only stock from the warehouse of the item
    ''' being packed.
    ''' </summary>
    Public Class InteractiveRestrictByWarehousePackingProposal
        Inherits InteractiveSerialNumberPackingProposal

        Public Sub New(baseProposal As IPackingProposal, owner As BusinessItem)
            MyBase.New(baseProposal, owner)
        End Sub

        Protected Overrides Sub OnConfirmationDialogRestrictSelection(sender As Object, args As PackingProposalConfirmationRestrictSelectionEventArgs)
            MyBase.OnConfirmationDialogRestrictSelection(sender, args)
            ' Items without a warehouse keep whatever restriction the base class set.
            If args.PackingDocumentItem IsNot Nothing AndAlso args.PackingDocumentItem.WarehouseId <> 0 Then
                Dim sql = "WarehousePlaceItem_Warehouse_ID = " & args.PackingDocumentItem.WarehouseId

                ' Combines with an existing restriction by AND, so a restriction "X" becomes "X
                ' AND WarehousePlaceItem_Warehouse_ID = 7".
                If Not String.IsNullOrEmpty(args.SQLRestriction) Then
                    args.SQLRestriction &= " AND " & sql
                Else
                    args.SQLRestriction = sql
                End If
            End If
        End Sub
    End Class
End Namespace
