Imports System.ComponentModel
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents.Items
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports Nortavex
Imports Nortavex.Business
Imports Nortavex.Business.CurrencyCalculatorFactory
Imports Nortavex.Business.Products.PriceCalculator
Imports Nortavex.Business.Products.PriceCalculator.Purchase
Imports Nortavex.Business.Products.PriceCalculator.Sales
Imports Nortavex.Business.Taxes
Imports Nortavex.Controls

Namespace SalesPurchaseBase.Documents.Items
    <Description("Gemeinsame Basisklasse für Produktzeilen (Sales & Purchase).")>
    Partial Public MustInherit Class ProductBase
        Inherits DocumentItemBase

        'supress multiple calls of UpdateAmount
        Private m_UpdatingAmount As Boolean = False

        ''' <summary>
        ''' Result tables of the product information request. The first table is the main product
        ''' row, exposed through ProductInfo. It is Nothing when no variant is chosen or when the
        ''' main query returns no row, so every reader has to handle Nothing.
        ''' </summary>
        Private m_ProductInfos As Table()
        ''' <summary>
        ''' Header row of the parent document, read in OnAfterOpen from the select that
        ''' OnOpenItemInternal queued under the key "&lt;item id&gt;_ParentItem".
        ''' </summary>
        Private m_ParentInfo As Table
        ''' <summary>
        ''' Defaults to True. Only GetProductLineDescription reads it, and only on purchase lines,
        ''' where it lets an empty purchase description fall back to the sales description.
        ''' </summary>
        Private m_UseProductSalesDescription As Boolean = True

        ''' <summary>
        ''' Code of the parent document type, taken from the parent BOID in OnAfterOpen and passed
        ''' to UpdateQuantity on save. UpdateQuantity uses it to choose the delivery note, invoice
        ''' or order/offer roll-up. While it is Nothing, none of those branches matches.
        ''' </summary>
        Protected DocumentCode As String
        Protected Source_ID As Long

#Region "Construction"
        '--------------------------------------------------------------------------------------------------------------
        ' Construction
        '--------------------------------------------------------------------------------------------------------------
        Protected Sub New()
            MyBase.New()

        End Sub
#End Region

#Region "Properties"
        ''' <summary>
        ''' Written only by LoadProductInformation in this class. Derived lines can replace the
        ''' whole set of tables.
        ''' </summary>
        Protected Property ProductInfos As Table()
            Get
                Return m_ProductInfos
            End Get
            Set(value As Table())
                m_ProductInfos = value
            End Set
        End Property

        ''' <summary>
        ''' Public switch for purchase lines. When True, a purchase product or variant description
        ''' that is empty is filled from the matching sales description, field by field.
        ''' </summary>
        Public Property UseProductSalesDescriptionInPurchaseDocuments As Boolean
            Get
                Return m_UseProductSalesDescription
            End Get
            Set(value As Boolean)
                m_UseProductSalesDescription = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the first table or Nothing, but it does not check for rows. That is why callers
        ''' such as SetProductRelatedProperties also test RowCount before reading row 0.
        ''' </summary>
        Protected ReadOnly Property ProductInfo As Table
            Get
                If m_ProductInfos Is Nothing OrElse m_ProductInfos.Length = 0 Then Return Nothing
                Return m_ProductInfos(0)
            End Get
        End Property

#End Region

#Region "Open"
        '--------------------------------------------------------------------------------------------------------------
        ' Open
        '--------------------------------------------------------------------------------------------------------------
        Protected Overrides Sub OnCreate()
            'if inserting new item, while a product is selected, ugly stuff happens here
            ' sometimes also in the converter. therfore here is the trap.
            If Me.ID = 0 AndAlso TypeOf Me.Parent Is ProductBase AndAlso TypeOf Me.Parent.Parent Is DocumentBase Then
                ' A new line (ID 0) that is created while another product line is its parent, with
                ' a document above that line, is moved up to the document. The new line then
                ' becomes a sibling of the selected line instead of hanging below it.
                Me.Parent = Me.Parent.Parent
            End If

            ' The base creation runs first. The four Runtime_ currency properties are then added
            ' without values. OnLayout fills them: the document currency, the company currency,
            ' the financial-account currency of this line, and the base currency of the currency
            ' calculator.
            MyBase.OnCreate()

            'Create local properties
            'DC_Currency_ID: Currency of document
            Me.Properties.Add("Runtime_DC_Currency_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
            'CC_Currency_ID: Currency of company
            Me.Properties.Add("Runtime_CC_Currency_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
            'FAC_Currency_ID: Currency of financial account
            Me.Properties.Add("Runtime_FAC_Currency_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
            'BC_Currency_ID: Base currency
            Me.Properties.Add("Runtime_BC_Currency_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)

            ' Only new lines take defaults from the header. Lines loaded from the database keep
            ' their stored controlling fields and delivery date.
            If ID = 0 Then SetDefaultValues()
        End Sub

        ''' <summary>
        ''' Decides between sales and purchase by checking whether the object's property infos
        ''' contain SalesDocumentItem_ID; otherwise it assumes purchase. It then queues the parent
        ''' document's full row under "&lt;ItemID&gt;_ParentItem". For a sales item 42 the select
        ''' reads terpSalesDocuments where SalesDocument_ID equals the
        ''' SalesDocumentItem_SalesDocument_ID of item 42. OnAfterOpen depends on this exact key.
        ''' </summary>
        Public Shared Sub OnOpenItemInternal(ItemID As Long, boi As BusinessObjectInfo, dbs As DBScript)
            Dim Prefix As String = ""
            If boi.PropertyInfos.KeyExists("SalesDocumentItem_ID") Then
                Prefix = "Sales"
            Else : Prefix = "Purchase"
            End If

            dbs.AddSelect(ItemID & "_ParentItem", "SELECT * FROM terp" & Prefix & "Documents WHERE " & Prefix & "Document_ID=(SELECT " & Prefix & "DocumentItem_" & Prefix & "Document_ID FROM terp" & Prefix & "DocumentsItems WHERE " & Prefix & "DocumentItem_ID=" & ItemID & ")")

            ' Called after the parent select has been queued, so the select is already in the
            ' script when the base-class handling runs.
            ReflectionInfo.InvokeBaseClass()
        End Sub

        Protected Overrides Sub OnAfterOpen(ByVal rs As ResultSet)
            MyBase.OnAfterOpen(rs)
            ' The key has to match the one built in OnOpenItemInternal, where ItemID is this
            ' line's ID. The table holds the single parent document row.
            m_ParentInfo = rs.GetTable(ID & "_ParentItem")

            ' Reads the parent's Document_BOID from row 0 and turns it into the document code that
            ' UpdateQuantity switches on. Prefix picks the Sales or Purchase column name.
            DocumentCode = SalesPurchaseDocuments.DocumentCode(CLng(m_ParentInfo.GetValue(0, Prefix & "Document_BOID")))
        End Sub
#End Region

#Region "Layout"
        '--------------------------------------------------------------------------------------------------------------
        ' Layout
        '--------------------------------------------------------------------------------------------------------------
        Protected Overrides Sub OnLayout()
            ' Each laid-out line raises the open-line counter of its document. OnClose lowers it
            ' again, as long as the document is still open.
            If TypeOf Me.Parent Is DocumentBase Then
                DirectCast(Me.Parent, DocumentBase).OpenLinesIncrement()
            End If

            ' The base layout runs first. The runtime currency values below are then copied from
            ' the parent header (document and company currency), from this line's own FAC currency
            ' property, and from the global base currency.
            MyBase.OnLayout()

            'Set Runtime_Document_Currency_ID
            Me.Properties("Runtime_DC_Currency_ID").ManagedValue = CLng(GetParentPropertyValue(Prefix & "Document_Currency_ID"))

            'Set Runtime_Company_Currency_ID
            Me.Properties("Runtime_CC_Currency_ID").ManagedValue = CLng(GetParentPropertyValue(Prefix & "Document_CC_Currency_ID"))

            'Set Runtime_FinancialAccount_Currency_ID
            Me.Properties("Runtime_FAC_Currency_ID").ManagedValue = CLng(Me.Properties(Prefix & "DocumentItem_FAC_Currency_ID").Value)

            'Set Runtime_BaseCurrency_ID
            Me.Properties("Runtime_BC_Currency_ID").ManagedValue = CurrencyCalculatorFactory.Instance.BaseCurrency.Id

        End Sub

        Protected Overrides Sub OnLayoutComplete()
            MyBase.OnLayoutComplete()
            ' Only existing lines move focus to the quantity field after layout. New lines keep
            ' whatever focus the base layout set.
            If ID <> 0 Then
                Properties(Prefix & "DocumentItem_Quantity").FindControl().SetFocus()
            End If
        End Sub
#End Region

#Region "Validation Rules"
        '--------------------------------------------------------------------------------------------------------------
        'validation rules
        '--------------------------------------------------------------------------------------------------------------
        Protected Overrides Sub SetUserValidationRulesSQL()
            'Basis function
            MyBase.SetUserValidationRulesSQL()

            ' Narrows the product lookup. Any existing rule is kept and joined with AND. A product
            ' qualifies if its variant is marked as part of this side (ProductVariant_PartSales or
            ' ProductVariant_PartPurchase = 1), or if the row has no variant but the product owns
            ' at least one such variant. In addition, item security must be off for the product,
            ' or a security setting must link the product to the document's company.
            Dim prd_id_prop As BusinessProperty = Me.Properties(Prefix & "DocumentItem_Product_ID")
            Dim rule As String = prd_id_prop.UserValidationRuleSQL
            If rule <> "" Then rule &= " AND "
            rule &= "(ProductVariant_Part" & Prefix & "=1 OR (ProductVariant_ID IS NULL AND EXISTS (SELECT ProductVariant_ID FROM terpProductsVariants WHERE ProductVariant_Product_ID=Product_ID AND ProductVariant_Part" & Prefix & "=1)))"
            rule &= " AND (Product_ItemSecurityActive = 0 OR EXISTS (SELECT 1 FROM terpItemsSecuritySettings WHERE ItemSecuritySetting_Item_ID = Product_ID AND ItemSecuritySetting_Related_Item_ID = " & CLng(GetParentPropertyValue(Prefix & "Document_Company_ID")) & "))"
            prd_id_prop.UserValidationRuleSQL = rule
            prd_id_prop = Nothing

            ' The runtime variant lookup gets the same company security filter. Here the variant
            ' itself has to be marked for this side; there is no fallback through the parent
            ' product.
            Dim prdvar_id_rtprop As BusinessProperty = Me.Properties("RuntimePV_" & Prefix & "DocumentItem_ProductVariant_ID")
            rule = prdvar_id_rtprop.UserValidationRuleSQL
            If rule <> "" Then rule &= " AND "
            rule &= "ProductVariant_Part" & Prefix & "=1"
            rule &= " AND (Product_ItemSecurityActive = 0 OR EXISTS (SELECT 1 FROM terpItemsSecuritySettings WHERE ItemSecuritySetting_Item_ID = Product_ID AND ItemSecuritySetting_Related_Item_ID = " & CLng(GetParentPropertyValue(Prefix & "Document_Company_ID")) & "))"
            prdvar_id_rtprop.UserValidationRuleSQL = rule
        End Sub

        '--------------------------------------------------------------------------------------------------------------
        ' Set Readonly
        '--------------------------------------------------------------------------------------------------------------
        Protected Overridable Shadows Sub SetReadOnly()
            ' The base class decides first whether the whole line is read-only. Only on an
            ' editable line does each controlling field become read-only when the header already
            ' sets it. For example, a header project ID of 17 makes the line's project field
            ' read-only, while a header value of 0 leaves it editable.
            MyBase.SetReadOnly()

            If Not Me.ReadOnly Then
                Me.Properties(Prefix & "DocumentItem_Project_ID").ReadOnly = CLng(GetParentPropertyValue(Prefix & "Document_Project_ID")) <> 0

                Me.Properties(Prefix & "DocumentItem_CostUnit_ID").ReadOnly = CLng(GetParentPropertyValue(Prefix & "Document_CostUnit_ID")) <> 0
                Me.Properties(Prefix & "DocumentItem_ProfitCenter_Dimension_ID").ReadOnly = CLng(GetParentPropertyValue(Prefix & "Document_ProfitCenter_Dimension_ID")) <> 0
                Me.Properties(Prefix & "DocumentItem_BusinessUnit_Dimension_ID").ReadOnly = CLng(GetParentPropertyValue(Prefix & "Document_BusinessUnit_Dimension_ID")) <> 0
                Me.Properties(Prefix & "DocumentItem_Personnel_ID").ReadOnly = CLng(GetParentPropertyValue(Prefix & "Document_Controlling_Personnel_ID")) <> 0

                ' The tax code follows the same rule. A header tax code also wins in
                ' SetProductTaxcode, so locking the line field keeps the two values aligned.
                Dim taxcid As Int64 = CLng(GetParentPropertyValue(Prefix & "Document_Taxcode_ID"))
                Me.Properties(Prefix & "DocumentItem_Taxcode_ID").ReadOnly = taxcid <> 0

            End If

        End Sub

        ''' <summary>
        ''' Copies project, cost unit, profit center, business unit and controlling person from the
        ''' header onto a new line. It also copies the target delivery date, using the header's
        ''' target date first and the document date as fallback.
        ''' </summary>
        Protected Overridable Sub SetDefaultValues()
            Me.Properties(Prefix & "DocumentItem_Project_ID").ManagedValue = GetParentPropertyValue(Prefix & "Document_Project_ID")

            Me.Properties(Prefix & "DocumentItem_CostUnit_ID").ManagedValue = GetParentPropertyValue(Prefix & "Document_CostUnit_ID")
            Me.Properties(Prefix & "DocumentItem_ProfitCenter_Dimension_ID").ManagedValue = GetParentPropertyValue(Prefix & "Document_ProfitCenter_Dimension_ID")
            Me.Properties(Prefix & "DocumentItem_BusinessUnit_Dimension_ID").ManagedValue = GetParentPropertyValue(Prefix & "Document_BusinessUnit_Dimension_ID")
            Me.Properties(Prefix & "DocumentItem_Personnel_ID").ManagedValue = GetParentPropertyValue(Prefix & "Document_Controlling_Personnel_ID")

            Me.Properties(Prefix & "DocumentItem_TargetDeliveryDate").ManagedValue = GetParentPropertyValue(Prefix & "Document_TargetDeliveryDate")
            ' Checks Value right after setting ManagedValue. If the header has no target delivery
            ' date, the line therefore falls back to the document date instead of staying empty.
            If Me.Properties(Prefix & "DocumentItem_TargetDeliveryDate").Value Is Nothing Then
                Me.Properties(Prefix & "DocumentItem_TargetDeliveryDate").ManagedValue = GetParentPropertyValue(Prefix & "Document_Date")
            End If

        End Sub
#End Region
#Region "Property Changed"
        '--------------------------------------------------------------------------------------------------------------
        'Property changed function
        '--------------------------------------------------------------------------------------------------------------
        Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
            'base function -> function call in the following (to their overrided functions)
            MyBase.OnPropertyChanged(sender, OldValue)


            ' Property names are built as Prefix & "DocumentItem_...". With an empty Prefix none
            ' of them could match, so both dispatch blocks are skipped.
            If Prefix <> String.Empty Then
                'Mögliche Aktionen:
                'Taxcode->Prizes refreshen (TaxMode-abhängig)
                'Product Changed: replace fill in input fields with default values
                Dim currencyId As Long
                ' First dispatch, for follow-up actions. A variant change reloads the product
                ' data, refills the dependent fields and reprices; it passes force when a Host
                ' exists, which skips the explicit-price prompt. A quantity change reprices,
                ' because the calculators receive the quantity. An amount or tax change converts
                ' that single value into the account currency. An account currency change converts
                ' all values, and an account change looks up the account's currency.
                Select Case sender.Name
                    Case Prefix & "DocumentItem_ProductVariant_ID"
                        LoadProductInformation()
                        SetProductRelatedProperties()
                        SetPrizeAndDiscount(Host IsNot Nothing)
                    Case (Prefix & "DocumentItem_Quantity")
                        SetPrizeAndDiscount()
                    Case (Prefix & "DocumentItem_Amount"), Prefix & "DocumentItem_AmountTax"
                        UpdateCurrencyAmount(sender)
                    Case Prefix & "DocumentItem_FAC_Currency_ID"
                        UpdateCurrencyAmounts()
                    Case Prefix & "DocumentItem_FinancialAccount_ID"
                        ' Reads FinancialAccount_Currency_ID of the newly chosen financial account
                        ' from the portal cache and stores it as the line's FAC currency.
                        currencyId = Portal.Cache.GetItemID(CLng(sender.Value), "[{FinancialAccount_Currency_ID}]")
                        Me.Properties(Prefix & "DocumentItem_FAC_Currency_ID").ManagedValue = currencyId
                End Select

                'Recalculate amount (changed in the UI by the user)
                Select Case sender.Name
                    ' Second dispatch, independent of the first. A quantity change therefore
                    ' reprices in the first block and then recalculates the amount here. This
                    ' order makes UpdateAmount see the freshly calculated price.
                    Case (Prefix & "DocumentItem_Quantity"),
                            (Prefix & "DocumentItem_Prize"),
                            (Prefix & "DocumentItem_Taxcode_ID"),
                            (Prefix & "DocumentItem_DiscountPercent"),
                            (Prefix & "DocumentItem_IsOption")
                        ' UpdateAmount guards itself with m_UpdatingAmount. Property writes made
                        ' during the recalculation therefore cannot start a nested recalculation.
                        UpdateAmount()
                End Select
            End If
        End Sub

        ''' <summary>
        ''' Checks quantity input before it is accepted. A quantity that breaks the variant's
        ''' minimum or packing factor is silently replaced through the ByRef NewValue, and a
        ''' temporary history note is shown when the line is visible.
        ''' </summary>
        Protected Overrides Sub OnPropertyValidate(ByVal sender As BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
            MyBase.OnPropertyValidate(sender, NewValue, cancel)

            If sender.Name = Prefix & "DocumentItem_Quantity" Then
                ' CDec turns an empty input into 0. With a minimum of 5, clearing the field
                ' therefore yields 5, and the note appears.
                Dim safeQuantity = ApplyQuantityRestrictions(CDec(NewValue))
                If safeQuantity <> CDec(NewValue) Then
                    NewValue = safeQuantity
                    If Me.Visible Then
                        Host.AddHistoryEntry("Temp", GetCaptionByKey("AutoReplaced_InvalidQuantity"), "msgbox1", 0, "", False, 5000)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Reads the side-specific minimum quantity and quantity factor of the variant. The values
        ''' come from the cached ProductInfo or, if that is not loaded, from a direct query. The
        ''' quantity is raised to the minimum and then rounded up to the next multiple of the
        ''' factor. Example: minimum 5, factor 4, input 3 becomes 5, then 5 Mod 4 = 1, so 5 - 1 + 4
        ''' = 8. A value of 0 for either setting disables that rule.
        ''' </summary>
        Protected Function ApplyQuantityRestrictions(ByVal quantity As Decimal) As Decimal
            Dim quantityMin As Decimal = 0
            Dim quantityFactor As Decimal = 0

            If ProductInfo IsNot Nothing Then
                quantityMin = CDec(ProductInfo.GetValue("ProductVariant_" & Prefix & "QuantityMin"))
                quantityFactor = CDec(ProductInfo.GetValue("ProductVariant_" & Prefix & "QuantityFactor"))

            Else
                ' Fallback for lines whose product data has not been loaded, for example a stored
                ' line opened without a variant change. With no variant, both limits stay 0 and
                ' the quantity is returned unchanged.
                Dim prod_id As Long = CType(Me.Properties(Prefix & "DocumentItem_ProductVariant_ID").Value, Long)
                If prod_id <> 0 Then
                    Dim prd_info As Table
                    prd_info = Portal.GetTable("SELECT ProductVariant_" & Prefix & "QuantityMin, ProductVariant_" & Prefix & "QuantityFactor FROM terpProductsVariants WHERE ProductVariant_ID=" & prod_id)
                    ' An unknown variant ID returns no row. Both limits then stay 0, so no
                    ' restriction applies.
                    If prd_info.RowCount > 0 Then
                        quantityMin = CDec(prd_info.GetValue(0, "ProductVariant_" & Prefix & "QuantityMin"))
                        quantityFactor = CDec(prd_info.GetValue(0, "ProductVariant_" & Prefix & "QuantityFactor"))
                    End If
                End If
            End If

            If quantityMin > 0 AndAlso quantity < quantityMin Then
                quantity = quantityMin
            End If

            If quantityFactor > 0 Then
                ' Decimal Mod also works with fractional factors. Input 2.5 with factor 1 leaves
                ' 0.5, which gives 2.5 - 0.5 + 1 = 3. Input 12 with factor 4 leaves 0 and stays
                ' 12.
                Dim missingQuantity = quantity Mod quantityFactor
                If missingQuantity <> 0 Then quantity = quantity - missingQuantity + quantityFactor
            End If

            Return quantity
        End Function

#End Region

#Region "Save"
        '--------------------------------------------------------------------------------------------------------------
        ' Save
        '--------------------------------------------------------------------------------------------------------------
        Protected Overrides Sub OnSaveInternal(ByVal dbs As DBScript, ByVal propertyResolver As Hashtable)
            ' The base save runs first, so this line's own insert or update is in the script
            ' before the checks and quantity roll-ups below refer to it.
            MyBase.OnSaveInternal(dbs, propertyResolver)

            'Check that non warehouse managed products cannot be deliveried
            If Me.Properties(Prefix & "DocumentItem_RequiresDelivery").HasChanged AndAlso
               CBool(Me.Properties(Prefix & "DocumentItem_RequiresDelivery").Value) Then
                ' Runs only when RequiresDelivery was switched on in this edit. The select returns
                ' the variant only if it is not warehouse-managed, and it is added as a
                ' CheckType.Empty check. The mark before it labels the check with the named
                ' message. The empty mark after it stops later statements from carrying that
                ' label.
                dbs.AddMark("WarehouseDeliveryRequiresWarehouseManagement")
                Dim sql As String = "SELECT ProductVariant_ID FROM terpProductsVariants WHERE ProductVariant_ID = " & CLng(Me.Properties(Prefix & "DocumentItem_ProductVariant_ID").Value) & " AND ProductVariant_WarehouseManaged = 0"
                dbs.AddCheck(CheckType.Empty, sql)
                dbs.AddMark("")
            End If

            'If the item is new (not created) or the quantity was changed by the user in the UI
            If ID = 0 OrElse Me.Properties(Prefix & "DocumentItem_Quantity").HasChanged Then
                Dim myID As String
                ' A new line has no database ID yet. The resolver string, built from the line's
                ' GUID, stands for the ID assigned inside the same script. The quantity SQL can
                ' therefore refer to the row that is about to be inserted.
                If ID = 0 Then
                    myID = ResolveID.GetResolverString(dbs, GUID)
                Else
                    myID = CStr(ID)
                End If
                ' Runs for new lines or when the quantity changed. These are the cases in which
                ' the delivered and invoiced quantities of linked source lines can change.
                UpdateQuantity(dbs, Prefix, DocumentCode, myID)
            End If
        End Sub

        Protected Overrides Sub OnClose(ByRef cancel As Boolean)
            ' Balances the OpenLinesIncrement from OnLayout. The counter is left alone when the
            ' parent document is already closed.
            If Parent IsNot Nothing AndAlso TypeOf Parent Is DocumentBase Then
                If Not Parent.IsClosed Then
                    DirectCast(Parent, DocumentBase).OpenLinesDecrement()
                End If
            End If
            MyBase.OnClose(cancel)
        End Sub

        '--------------------------------------------------------------------------------------------------------------
        'refresh UI State
        '--------------------------------------------------------------------------------------------------------------
        Protected Overrides Sub OnSyncUIState(reason As BusinessProperty)
            ' After the base sync, a change to any project or controlling field compares the line
            ' with its project and shows or removes the mismatch warning. Errors in this step are
            ' only logged, so they cannot interrupt the UI refresh.
            MyBase.OnSyncUIState(reason)

            Try
                If reason IsNot Nothing Then
                    Select Case reason.Name
                        Case (Prefix & "DocumentItem_Project_ID"),
                             (Prefix & "DocumentItem_CostUnit_ID"),
                             (Prefix & "DocumentItem_ProfitCenter_Dimension_ID"),
                             (Prefix & "DocumentItem_BusinessUnit_Dimension_ID"),
                             (Prefix & "DocumentItem_Personnel_ID")
                            CheckProjectControllingProperties()
                    End Select
                End If
            Catch ex As Exception
                Portal.Trace.Log(ex, Me)
            End Try
        End Sub

        'Rechnung / Lieferschein / Gutschrift etc.
        '--------------------------------------------------------------------------------------------------------------
        'determine the proper ebusiness module sql business item
        '--------------------------------------------------------------------------------------------------------------
        Protected Friend Overrides Function GetModuleSQLBusinessItem() As BusinessItem
            ' Module SQL for a line is resolved against its parent document, not against the line
            ' itself.
            Return Parent
        End Function


        '--------------------------------------------------------------------------------------------------------------
        'Handle item deletion (update quantities)
        '--------------------------------------------------------------------------------------------------------------
        Public Shared Sub OnDeleteItem(ItemID As Long, BOI As BusinessObjectInfo, DeleteInfo As DeleteInfo)
            ' Shared delete hook. Purchase is the default, and the sales prefix is chosen when the
            ' business object's table list names terpSalesDocuments.
            Dim Prefix As String = "Purchase"
            If InStr(BOI.Tables, "terpSalesDocuments") > 0 Then Prefix = "Sales"

            ' Quantity updates go into the before-delete script, so the deleted line still exists
            ' when the SQL runs. UpdateQuantity is told to exclude it from the sums.
            Dim dbs As DBScript = DeleteInfo.BeforeDeleteDBScript

            ' Find document id
            Dim dt As Table = DeleteInfo.Portal.GetTable($"SELECT {Prefix}DocumentItem_{Prefix}Document_ID, {Prefix}Document_BOID
FROM terp{Prefix}DocumentsItems 
JOIN terp{Prefix}Documents ON {Prefix}DocumentItem_{Prefix}Document_ID = {Prefix}Document_ID
WHERE {Prefix}DocumentItem_ID = {ItemID}")

            ' Looks up the document ID and the document BOID of the line being deleted. Both are
            ' needed for the quantity roll-up, the amount refresh and the server event.
            If dt IsNot Nothing And dt.RowCount > 0 Then
                Dim DocumentID = dt.GetValueAsInt64(0, Prefix & "DocumentItem_" & Prefix & "Document_ID")
                Dim documentBoid = dt.GetValueAsInt64(0, Prefix & "Document_BOID")

                'Update quantity at order, but only for sales documents - purchase-documents connection is different
                If Prefix = "Sales" Then
                    ' Only sales lines roll quantities back to their sources on delete. The
                    ' excludeID flag removes this line's quantity from every sum it belongs to.
                    UpdateQuantity(dbs, Prefix, SalesPurchaseDocuments.DocumentCode(documentBoid), CStr(ItemID), True)
                End If

                ' When the whole document is being deleted, the amount refresh and the update
                ' event are skipped. The quantity roll-up queued above still runs.
                If DeleteInfo.IsDeleting(DocumentID) Then Exit Sub
                ' Update amounts in document
                dbs = DeleteInfo.AdditionalDBScript

                ' Switches to the additional script and queues a recalculation of the document
                ' totals there.
                DocumentBase.RefreshAmounts(dbs, Prefix, CStr(DocumentID))

                ' Posts an update event for the document with the current user's ID, so that
                ' listeners can refresh the document.
                DeleteInfo.Portal.PostServerEvent(dbs, ServerEventEnum.UpdateEvent, DocumentID, documentBoid, DeleteInfo.Portal.User.ID, Long.MaxValue)
            Else
                ' The line is missing from the database. Nothing is rolled back or refreshed, but
                ' the base handling below still runs.
                BW2Browser.Portal.CurrentInstance.Trace.Log($"An item with ID [{ItemID}] is being deleted but cannot be found in the database.", Nothing)
            End If

            ReflectionInfo.InvokeBaseClass()
        End Sub
#End Region

#Region "Project/Controlling"
        ''' <summary>
        ''' Runs only with a host and a visible line. Without a project, the warning is removed.
        ''' Otherwise the line's cost unit, profit center, business unit and controlling person are
        ''' compared with the project's values, and the first difference raises the warning. The
        ''' personnel column is aliased to Project_Personnel_ID so that one suffix list can build
        ''' both the line and the project column names.
        ''' </summary>
        Private Sub CheckProjectControllingProperties()
            If Host IsNot Nothing AndAlso Visible Then
                Dim projid As Long = CLng(Properties(Prefix & "DocumentItem_Project_ID").Value)
                If projid = 0 Then
                    Host.RemoveHistoryEntry("DifferentProjectControllingProperties")
                    Return
                End If

                Dim projinf As Table = [GetTable]("SELECT Project_CostUnit_ID, Project_ProfitCenter_Dimension_ID, Project_BusinessUnit_Dimension_ID, Project_Controlling_Personnel_ID AS Project_Personnel_ID FROM terpProjects WHERE Project_ID=" & projid)
                ' If the project row is missing, any existing warning is left exactly as it was.
                If projinf.RowCount > 0 Then
                    Dim cnts As String() = New String() {"_CostUnit_ID", "_ProfitCenter_Dimension_ID", "_BusinessUnit_Dimension_ID", "_Personnel_ID"}
                    Dim diff As Boolean = False
                    For i As Integer = 0 To cnts.GetUpperBound(0)
                        If CLng(Properties(Prefix & "DocumentItem" & cnts(i)).Value) <> CLng(projinf.GetValue(0, "Project" & cnts(i))) Then
                            diff = True
                            Exit For
                        End If
                    Next

                    If diff Then
                        Host.AddHistoryEntry("DifferentProjectControllingProperties", GetCaptionByKey("DifferentControllingPropertiesInProject"), "msgbox1")
                    Else
                        Host.RemoveHistoryEntry("DifferentProjectControllingProperties")
                    End If
                End If
            End If
        End Sub
#End Region

#Region "Product"
        ''' <summary>
        ''' Returns two language numbers for the description lookup. The first is the document's
        ''' language dimension name, parsed as an integer, or the user's current language when that
        ''' name is empty. The second comes from a registry setting that points to a language
        ''' dimension, with separate keys for purchase and sales. If that step fails or yields 0,
        ''' the first translation caption number is used, and when there are no captions, the first
        ''' language is repeated.
        ''' </summary>
        Protected Overridable Function GetLanguageNumbersForProductDescription() As Integer()
            'Languages for product description: purchase / sales: by user settings
            Dim plang As String = Portal.Cache.GetItemText(CLng(GetParentPropertyValue(Prefix & "Document_Language_Dimension_ID")), "[{Dimension_Name}]")
            If plang = "" Then plang = Portal.User.CurrentLanguage
            Dim [Language]() As Integer = New Integer(1) {}
            ' The dimension name or the user language must be a numeric string; CInt rejects
            ' anything else.
            [Language](0) = CInt(plang)
            'use default product description language
            Try
                Dim registryKey As String = If(Prefix = "Purchase", Portal.RegistryEntry("cb1bf41c-7d53-4373-980b-16439bdd55d2"), Portal.RegistryEntry("22484df3-be65-4387-bfde-55bb80c74e83"))
                If Not String.IsNullOrEmpty(registryKey) Then
                    Dim product_description_language_setting_item_id As Long = Portal.GetItemIDbyGUID(registryKey)
                    [Language](1) = CInt(Portal.Cache.GetItemText(product_description_language_setting_item_id, "[{Dimension_Name}]"))
                End If
            Catch ex As Exception
                ' Any failure while reading the registry setting, the item ID or the dimension is
                ' treated as "no setting". The check below then fills in a fallback.
                [Language](1) = 0
            End Try

            If [Language](1) = 0 Then
                [Language](1) = If(Portal.Translation.CaptionCount > 0, Portal.Translation.CaptionNumbers(0), CInt(plang))
            End If

            Return [Language]
        End Function

        ''' <summary>
        ''' Builds six language-dependent text columns through Portal.GetLanguageSQL: product and
        ''' variant captions, sales product and variant descriptions, and purchase product and
        ''' variant descriptions. Their aliases are the names that SetProductRelatedProperties
        ''' reads.
        ''' </summary>
        Protected Overridable Function GetProductInformationRequestTextFields(languages As Integer()) As List(Of String)
            Return New List(Of String) From {
                Portal.GetLanguageSQL("terpCaptions.Caption_Caption", languages, "", "ProductCaption", 0, Nothing),
                Portal.GetLanguageSQL("terpCaptions2.Caption_Caption", languages, "", "VariantCaption", 0, Nothing),
                Portal.GetLanguageSQL("terpDescriptionsProducts.Description_Description", languages, "", "SalesProductDescription", 0, Nothing),
                Portal.GetLanguageSQL("terpDescriptionsVariants.Description_Description", languages, "", "SalesVariantDescription", 0, Nothing),
                Portal.GetLanguageSQL("terpDescriptionsProducts2.Description2_Description", languages, "", "PurchaseProductDescription", 0, Nothing),
                Portal.GetLanguageSQL("terpDescriptionsVariants2.Description2_Description", languages, "", "PurchaseVariantDescription", 0, Nothing)
            }
        End Function

        ''' <summary>
        ''' Column list for the main product query. Each COALESCE is split over two list entries.
        ''' The "," used by String.Join glues the parts back into "COALESCE(account column,variant
        ''' column) AS FinAcc_ID" and the matching Taxcode_ID expression. The account-specific price
        ''' record therefore wins over the variant price record whenever it has a value. Both price
        ''' dimensions are selected under separate aliases for the same reason.
        ''' </summary>
        Protected Overridable Function GetProductInformationRequestFields(parameters As ProductInformationRequestParameters) As List(Of String)
            Dim result = New List(Of String) From {
                "Product_Code",
                "ProductVariant_Code",
                "ProductVariantAccount_ProductCode",
                "ProductVariantAccount_ProductVariantCode",
                "ProductVariantAccount_Caption",
                "ProductVariantAccount_UnitFactor",
                "terpProductsVariantsPrizes.ProductVariantPrize_" & Prefix & "PrizeDimension AS ProductPrizeDimension",
                "terpProductsVariantsPrizesAccounts.ProductVariantPrize_" & Prefix & "PrizeDimension AS AccountPrizeDimension",
                "ProductVariant_IgnoreProductCaption",
                "Product_Unit_ID",
                "ProductVariantAccount_Unit_ID",
                "ProductVariant_" & Prefix & "QuantityMin",
                "ProductVariant_" & Prefix & "QuantityFactor",
                "ProductVariantAccount_Description",
                "ProductVariant_BOID",
                "Product_ID",
                "ProductVariant_ID",
                "Product_" & Prefix & "_UnitFactor",
                "Product_" & Prefix & "_Unit_ID",
                "COALESCE(terpProductsVariantsPrizesAccounts.ProductVariantPrize_" & Prefix & "_FinancialAccount_ID",
                "terpProductsVariantsPrizes.ProductVariantPrize_" & Prefix & "_FinancialAccount_ID) AS FinAcc_ID",
                "COALESCE(terpProductsVariantsPrizesAccounts.ProductVariantPrize_" & Prefix & "_Taxcode_ID",
                "terpProductsVariantsPrizes.ProductVariantPrize_" & Prefix & "_Taxcode_ID) AS Taxcode_ID",
                "ProductVariantAccount_QuantityMin",
                "ProductVariantAccount_QuantityFactor",
                "ProductVariant_WarehouseManaged",
                "ProductVariant_Sales_CostUnit_ID",
                "ProductVariant_Sales_ProfitCenter_Dimension_ID",
                "ProductVariant_Sales_BusinessUnit_Dimension_ID",
                "ProductVariant_Purchase_CostUnit_ID",
                "ProductVariant_Purchase_ProfitCenter_Dimension_ID",
                "ProductVariant_Purchase_BusinessUnit_Dimension_ID",
                "ProductVariantWarehouse_Warehouse_ID",
                "ProductVariant_CaptionHandling_Dimension_ID",
                "ProductVariant_Weight"
            }
            ' The language text columns are added last. Derived classes can override either list
            ' without rebuilding the other.
            result.AddRange(GetProductInformationRequestTextFields(parameters.Languages))
            Return result
        End Function

        ''' <summary>
        ''' Every join is a LEFT JOIN, so a variant without account data, warehouse entry, prices,
        ''' captions or descriptions still returns its row, with NULLs. Product_ID is joined on
        ''' COALESCE(ProductVariant_Product_ID, ProductVariant_ID), so a product row without a
        ''' parent matches itself. Account data is limited to the document account, and the
        ''' warehouse to the document's company and site. The price table is joined twice: once for
        ''' the variant and once for the account record.
        ''' </summary>
        Protected Overridable Function GetProductInformationRequestFromQuery(parameters As ProductInformationRequestParameters) As String
            Dim result As String = " FROM terpProductsVariants" _
                            & " LEFT JOIN terpProducts ON Product_ID=COALESCE(ProductVariant_Product_ID,ProductVariant_ID)" _
                            & " LEFT JOIN terpProductsVariantsAccounts ON ProductVariantAccount_ProductVariant_ID=ProductVariant_ID" _
                            & " AND ProductVariantAccount_Account_ID=" & parameters.AccountId _
                            & " LEFT JOIN twofProductsVariantsWarehouses ON ProductVariantWarehouse_ProductVariant_ID=ProductVariant_ID" _
                            & " AND ProductVariantWarehouse_Company_ID=" & parameters.CompanyId _
                            & " AND ProductVariantWarehouse_CompanySite_ID=" & parameters.CompanySiteId _
                            & " LEFT JOIN terpProductsVariantsPrizes ON ProductVariantPrize_ID = ProductVariant_ID" _
                            & " LEFT JOIN terpProductsVariantsPrizes AS terpProductsVariantsPrizesAccounts" _
                            & " ON terpProductsVariantsPrizesAccounts.ProductVariantPrize_ID = ProductVariantAccount_ID" _
                            & " LEFT JOIN terpCaptions ON Caption_ID = Product_ID" _
                            & " LEFT JOIN terpCaptions AS terpCaptions2 ON  terpCaptions2.Caption_ID = ProductVariant_ID" _
                            & " LEFT JOIN terpDescriptions AS terpDescriptionsProducts ON terpDescriptionsProducts.Description_ID = Product_ID" _
                            & " LEFT JOIN terpDescriptions AS terpDescriptionsVariants ON terpDescriptionsVariants.Description_ID = ProductVariant_ID" _
                            & " LEFT JOIN terpDescriptions2 AS terpDescriptionsProducts2 ON terpDescriptionsProducts2.Description2_ID = Product_ID" _
                            & " LEFT JOIN terpDescriptions2 AS terpDescriptionsVariants2 ON terpDescriptionsVariants2.Description2_ID = ProductVariant_ID "
            Return result
        End Function

        ''' <summary>
        ''' Returns a list with one statement. GetTables returns its tables in list order, so
        ''' derived classes can append more statements while table 0 stays the main product row.
        ''' </summary>
        Protected Overridable Function GetProductInformationRequest(parameters As ProductInformationRequestParameters) As List(Of String)
            Dim fields = GetProductInformationRequestFields(parameters)
            Dim fromQuery = GetProductInformationRequestFromQuery(parameters)
            Dim sql As String = "SELECT " & String.Join(",", fields) & " " & fromQuery & " WHERE ProductVariant_ID = " & parameters.ProductVariantId
            Return New List(Of String) From {sql}
        End Function

        ''' <summary>
        ''' Reloads the product data for the current variant, using the parent's account, company
        ''' and site. The same parameters feed the FROM clause filters.
        ''' </summary>
        Protected Overridable Sub LoadProductInformation()
            If Properties(Prefix & "DocumentItem_ProductVariant_ID").IsEmpty Then
                ProductInfos = Nothing
            Else
                Dim parameters = New ProductInformationRequestParameters(CLng(Properties(Prefix & "DocumentItem_ProductVariant_ID").Value),
                                                                         CLng(GetParentPropertyValue(Prefix & "Document_Account_ID")),
                                                                         CLng(GetParentPropertyValue(Prefix & "Document_Company_ID")),
                                                                         CLng(GetParentPropertyValue(Prefix & "Document_CompanySite_ID")),
                                                                         GetLanguageNumbersForProductDescription())
                Dim request = GetProductInformationRequest(parameters)
                Dim tables = GetTables(request.ToArray())
                ' A main query without rows clears the cache entirely, so readers only have to
                ' check for Nothing. Otherwise all tables are kept.
                If tables(0).RowCount = 0 Then ProductInfos = Nothing Else ProductInfos = tables
            End If
        End Sub

        ''' <summary>
        ''' Fills the line from the cached product row. This covers codes, name, description, unit,
        ''' delivery flag, price dimension, financial account and tax code, controlling fields,
        ''' warehouse, and finally a recheck of the current quantity against the new variant's
        ''' limits.
        ''' </summary>
        Protected Overridable Sub SetProductRelatedProperties()
            If ProductInfo Is Nothing OrElse ProductInfo.RowCount = 0 Then Return

            ' The account-specific product code wins when it is not blank after trimming.
            ' Otherwise the general product code is used. The variant code below follows the same
            ' rule.
            If String.IsNullOrEmpty(Trim(ProductInfo.GetValueAsString(0, "ProductVariantAccount_ProductCode"))) Then
                Me.Properties(Prefix & "DocumentItem_ProductCode").ManagedValue = Trim(ProductInfo.GetValueAsString(0, "Product_Code"))
            Else
                Me.Properties(Prefix & "DocumentItem_ProductCode").ManagedValue = Trim(ProductInfo.GetValueAsString(0, "ProductVariantAccount_ProductCode"))
            End If

            If String.IsNullOrEmpty(Trim(ProductInfo.GetValueAsString(0, "ProductVariantAccount_ProductVariantCode"))) Then
                Me.Properties(Prefix & "DocumentItem_ProductVariantCode").ManagedValue = Trim(ProductInfo.GetValueAsString(0, "ProductVariant_Code"))
            Else
                Me.Properties(Prefix & "DocumentItem_ProductVariantCode").ManagedValue = Trim(ProductInfo.GetValueAsString(0, "ProductVariantAccount_ProductVariantCode"))
            End If

            'Name
            If ProductInfo.GetValueAsBoolean(0, "ProductVariant_IgnoreProductCaption") Then
                ' When the variant ignores the product caption, the second name line is cleared.
                ' The name then becomes the account caption, else the variant caption, else the
                ' product caption, taking the first that is not blank.
                Me.Properties(Prefix & "DocumentItem_Name2").ManagedValue = ""
                If Not String.IsNullOrEmpty(Trim(ProductInfo.GetValueAsString(0, "ProductVariantAccount_Caption"))) Then
                    Me.Properties(Prefix & "DocumentItem_Name").ManagedValue = Trim(ProductInfo.GetValueAsString(0, "ProductVariantAccount_Caption"))
                ElseIf Not String.IsNullOrEmpty(Trim(ProductInfo.GetValueAsString(0, "VariantCaption"))) Then
                    Me.Properties(Prefix & "DocumentItem_Name").ManagedValue = Trim(ProductInfo.GetValueAsString(0, "VariantCaption"))
                Else
                    Me.Properties(Prefix & "DocumentItem_Name").ManagedValue = Trim(ProductInfo.GetValueAsString(0, "ProductCaption"))
                End If
            Else
                ' Otherwise the name is the product caption, and the second line is the account
                ' caption or else the variant caption. The second line is set only when that value
                ' is not blank and differs from the name; if not, Name2 keeps its previous value.
                Me.Properties(Prefix & "DocumentItem_Name").ManagedValue = Trim(ProductInfo.GetValueAsString(0, "ProductCaption"))

                Dim captionSecondLine As String = Trim(ProductInfo.GetValueAsString(0, "ProductVariantAccount_Caption"))
                If captionSecondLine = String.Empty Then captionSecondLine = Trim(ProductInfo.GetValueAsString(0, "VariantCaption"))

                If captionSecondLine <> "" AndAlso captionSecondLine <> CStr(Me.Properties(Prefix & "DocumentItem_Name").Value) Then
                    Me.Properties(Prefix & "DocumentItem_Name2").ManagedValue = captionSecondLine
                End If
            End If

            'Description & Name
            Dim ignoreCaption As Boolean = ProductInfo.GetValueAsBoolean(0, "ProductVariant_IgnoreProductCaption")
            ' Collects the inputs for the description. Caption handling and the product and
            ' variant IDs decide how the texts are combined, and the account description is always
            ' appended last.
            Dim captionHandling As Long = ProductInfo.GetValueAsInt64(0, "ProductVariant_CaptionHandling_Dimension_ID")

            Dim salesProductDescription As String = Trim(ProductInfo.GetValueAsString(0, "SalesProductDescription"))
            Dim salesProductVariantDescription As String = Trim(ProductInfo.GetValueAsString(0, "SalesVariantDescription"))

            Dim purchaseProductDescription As String = Trim(ProductInfo.GetValueAsString(0, "PurchaseProductDescription"))
            Dim purchaseProductVariantDescription As String = Trim(ProductInfo.GetValueAsString(0, "PurchaseVariantDescription"))

            Dim customerProductDescription As String = Trim(ProductInfo.GetValueAsString(0, "ProductVariantAccount_Description"))
            Dim productId As Long = ProductInfo.GetValueAsInt64(0, "Product_ID")
            Dim productVariantId As Long = ProductInfo.GetValueAsInt64(0, "ProductVariant_ID")

            ' The nine-argument overload picks the sales or purchase texts for this side. It then
            ' hands over to the seven-argument overload that merges them.
            Me.Properties(Prefix & "DocumentItem_Description").ManagedValue = GetProductLineDescription(ignoreCaption, productId, productVariantId, captionHandling, salesProductDescription, salesProductVariantDescription, purchaseProductDescription, purchaseProductVariantDescription, customerProductDescription)

            'Unit
            Dim unit_id As Long = ProductInfo.GetValueAsInt64(0, "ProductVariantAccount_Unit_ID")
            ' Unit fallback chain. The account unit with its factor comes first, then the
            ' product's side-specific unit and factor. The last step is the base unit with factor
            ' 1. Delivered and invoiced quantities are reset, because they belonged to the
            ' previous product.
            Dim ufac As Decimal = ProductInfo.GetValueAsDecimal(0, "ProductVariantAccount_UnitFactor")
            If unit_id = 0 Then
                unit_id = ProductInfo.GetValueAsInt64(0, "Product_" & Prefix & "_Unit_ID")
                ufac = ProductInfo.GetValueAsDecimal(0, "Product_" & Prefix & "_UnitFactor")
            End If
            If unit_id = 0 Then
                unit_id = ProductInfo.GetValueAsInt64(0, "Product_Unit_ID")
                ufac = 1
            End If
            Me.Properties(Prefix & "DocumentItem_Unit_ID").ManagedValue = unit_id
            Me.Properties(Prefix & "DocumentItem_UnitFactor").ManagedValue = ufac
            Me.Properties(Prefix & "DocumentItem_Delivered_Quantity").ManagedValue = 0
            Me.Properties(Prefix & "DocumentItem_Invoiced_Quantity").ManagedValue = 0

            'RequiresDelivery
            Dim required_delivery = ProductInfo.GetValueAsBoolean(0, "ProductVariant_WarehouseManaged")
            ' A warehouse-managed variant turns RequiresDelivery on and leaves it editable. Any
            ' other variant turns it off and makes it read-only.
            Me.Properties(Prefix & "DocumentItem_RequiresDelivery").ManagedValue = required_delivery
            Me.Properties(Prefix & "DocumentItem_RequiresDelivery").ReadOnly = Not required_delivery

            'Prize-Dimension
            If ProductInfo.GetValueAsDecimal(0, "AccountPrizeDimension") > 0 Then
                'Prize Dimension bereits gesetzt
                Me.Properties(Prefix & "DocumentItem_PrizeDimension").ManagedValue = ProductInfo.GetValueAsDecimal(0, "AccountPrizeDimension")
            ElseIf ProductInfo.GetValueAsDecimal(0, "ProductPrizeDimension") > 0 Then
                'Prizedimension aus ProductVariantPrize
                Me.Properties(Prefix & "DocumentItem_PrizeDimension").ManagedValue = ProductInfo.GetValueAsDecimal(0, "ProductPrizeDimension")
            Else
                ' The price dimension comes from the account price if positive, else the variant
                ' price if positive, else 1. UpdateAmount divides by this value, so 1 keeps
                ' amounts unscaled.
                Me.Properties(Prefix & "DocumentItem_PrizeDimension").ManagedValue = 1
            End If

            'Financial Account & Taxcode
            SetProductFinancialAccount(False)
            ' Both setters receive False because ProductInfo was just loaded. Each applies the
            ' company alias mapping before storing its value.
            SetProductTaxcode(False)

            'CostUnit/PrC
            Dim ctrlMapping As String() = New String() {"_CostUnit_ID", "_ProfitCenter_Dimension_ID", "_BusinessUnit_Dimension_ID"}
            ' A controlling field is taken from the variant's side-specific default only when it
            ' is not read-only. Values locked by the header through SetReadOnly therefore survive
            ' a product change.
            For i As Integer = 0 To ctrlMapping.GetUpperBound(0)
                With Me.Properties(Prefix & "DocumentItem" & ctrlMapping(i))
                    If Not .ReadOnly Then
                        .ManagedValue = ProductInfo.GetValueAsInt64(0, "ProductVariant_" & Prefix & ctrlMapping(i))
                    End If
                End With
            Next
            'Warehouse
            If Me.Properties.Exists(Prefix & "DocumentItem_Warehouse_ID") AndAlso CLng(Me.Properties(Prefix & "DocumentItem_Warehouse_ID").Value) = 0 Then
                Dim warehouseId = ProductInfo.GetValueAsInt64(0, "ProductVariantWarehouse_Warehouse_ID")
                ' The variant's warehouse for this company and site is filled in only when the
                ' line has a warehouse property, that property is still 0, and the variant
                ' actually has a warehouse.
                If warehouseId <> 0 Then Me.Properties(Prefix & "DocumentItem_Warehouse_ID").Value = warehouseId
            End If


            ' Reapplies the new variant's minimum and factor to the quantity the line already had.
            ' A change is written back and announced with the same temporary note as in
            ' validation.
            Dim currentQuantity As Decimal = CDec(Me.Properties(Prefix & "DocumentItem_Quantity").Value)
            Dim newQuantity = ApplyQuantityRestrictions(currentQuantity)
            If newQuantity <> currentQuantity Then
                Me.Properties(Prefix & "DocumentItem_Quantity").Value = newQuantity
                If Me.Visible Then
                    Host.AddHistoryEntry("Temp", GetCaptionByKey("AutoReplaced_InvalidQuantity"), "msgbox1", 0, "", False, 5000)
                End If
            End If
        End Sub

        ''' <summary>
        ''' The header tax code wins. Without one, the product's tax code is used, taken from the
        ''' account price record or else the variant price record. The result is then mapped through
        ''' the company's tax code aliases. With loadProductInfo True, missing product data is
        ''' loaded first.
        ''' </summary>
        Sub SetProductTaxcode(loadProductInfo As Boolean)
            Dim company_id As Long = CLng(GetParentPropertyValue(Prefix & "Document_Company_ID"))

            If loadProductInfo Then
                If ProductInfo Is Nothing OrElse ProductInfo.RowCount = 0 Then LoadProductInformation()
            End If

            Dim taxcid As Long = 0

            taxcid = CLng(GetParentPropertyValue(Prefix & "Document_Taxcode_ID"))
            If taxcid = 0 Then taxcid = ProductInfo.GetValueAsInt64(0, "TaxCode_ID")

            taxcid = GetTaxcodeAlias(taxcid, company_id)

            Me.Properties(Prefix & "DocumentItem_Taxcode_ID").ManagedValue = taxcid
        End Sub

        ''' <summary>
        ''' The financial account is chosen from the product (account price record before variant
        ''' price record), then the header, then the company's default for this side from the cache.
        ''' A cache failure leaves 0. The result is finally mapped through the company's account
        ''' aliases.
        ''' </summary>
        Sub SetProductFinancialAccount(loadProductInfo As Boolean)
            Dim company_id As Long = CLng(GetParentPropertyValue(Prefix & "Document_Company_ID"))

            If loadProductInfo Then
                If ProductInfo Is Nothing OrElse ProductInfo.RowCount = 0 Then LoadProductInformation()
            End If

            Dim faid As Long = ProductInfo.GetValueAsInt64(0, "FinAcc_ID")
            If faid = 0 Then
                faid = CLng(GetParentPropertyValue(Prefix & "Document_FinancialAccount_ID"))
                If faid = 0 Then
                    Try
                        faid = Portal.Cache.GetItemID(company_id, "[{Company_" & Prefix & "_FinancialAccount_ID}]")
                    Catch
                    End Try
                End If
            End If

            faid = GetFinancialAccountAlias(faid, company_id)

            Me.Properties(Prefix & "DocumentItem_FinancialAccount_ID").ManagedValue = faid
        End Sub

        ''' <summary>
        ''' Selects the texts for this side. Purchase lines use the purchase descriptions, and each
        ''' empty one may fall back to its sales counterpart when
        ''' UseProductSalesDescriptionInPurchaseDocuments is set. Sales lines use the sales
        ''' descriptions directly. Any other prefix passes Nothing for both.
        ''' </summary>
        Protected Overridable Function GetProductLineDescription(suppressDescription As Boolean, productId As Long, productVariantId As Long, captionHandlingId As Long, salesProductDescription As String, salesProductVariantDescription As String, purchaseProductDescription As String, purchaseProductVariantDescription As String, customerDescription As String) As String
            Dim productDescription As String = Nothing
            Dim productVariantDescription As String = Nothing

            If Prefix = "Purchase" Then
                productDescription = purchaseProductDescription
                productVariantDescription = purchaseProductVariantDescription
                If String.IsNullOrEmpty(productDescription) AndAlso Me.UseProductSalesDescriptionInPurchaseDocuments Then productDescription = salesProductDescription
                If String.IsNullOrEmpty(productVariantDescription) AndAlso Me.UseProductSalesDescriptionInPurchaseDocuments Then productVariantDescription = salesProductVariantDescription
            End If

            If Prefix = "Sales" Then
                productDescription = salesProductDescription
                productVariantDescription = salesProductVariantDescription
            End If

            Return GetProductLineDescription(suppressDescription, productId, productVariantId, captionHandlingId, productDescription, productVariantDescription, customerDescription)
        End Function

        ''' <summary>
        ''' Suppression returns Nothing. A line whose product is its own variant, or whose caption
        ''' handling is "ignore variant", merges the product and account texts. Otherwise the
        ''' variant text is first converted to RTF if it is HTML, and the order follows the caption
        ''' handling: "replaced" gives variant then account; "placed ahead" gives variant, product,
        ''' account; any other value gives product, variant, account.
        ''' </summary>
        Protected Overridable Function GetProductLineDescription(suppressDescription As Boolean, productId As Long, productVariantId As Long, captionHandlingId As Long, productDescription As String, productVariantDescription As String, customerDescription As String) As String
            If suppressDescription Then
                Return Nothing
            End If

            If productId = productVariantId OrElse captionHandlingId = Constants.Sales.Dimensions.CaptionHandlingIgnoreVariantItem.Id Then
                Return Nortavex.Controls.FormattedTextConverter.MergeRtfContent({productDescription, customerDescription}, True, True)
            Else
                Try
                    If Nortavex.Controls.FormattedTextConverter.IsHtml(productVariantDescription) Then
                        productVariantDescription = Nortavex.Controls.FormattedTextConverter.ConvertHtmlToRtf(productVariantDescription, Nothing)
                    ElseIf Nortavex.Controls.FormattedTextConverter.IsBW2Html(productVariantDescription) Then
                        productVariantDescription = Nortavex.Controls.FormattedTextConverter.ConvertBW2HtmlToRtf(productVariantDescription)
                    End If
                Catch ex As Exception
                    ' A variant text that cannot be converted is logged and dropped. The line
                    ' still gets the product and account texts instead of failing.
                    Portal.Trace.Log(ex, "Convertion of Product-Variant description to RTF failed. The description is ignored.", Me)
                    productVariantDescription = String.Empty
                End Try

                If captionHandlingId = Constants.Sales.Dimensions.CaptionHandlingReplacedItem.Id Then
                    Return Nortavex.Controls.FormattedTextConverter.MergeRtfContent({productVariantDescription, customerDescription}, True, True)
                ElseIf captionHandlingId = Constants.Sales.Dimensions.CaptionHandlingPlacedAheadOfItem.Id Then
                    Return Nortavex.Controls.FormattedTextConverter.MergeRtfContent({productVariantDescription, productDescription, customerDescription}, True, True)
                Else
                    Return Nortavex.Controls.FormattedTextConverter.MergeRtfContent({productDescription, productVariantDescription, customerDescription}, True, True)
                End If
            End If
        End Function

        ''' <summary>
        ''' Maps a tax code to its company-specific alias. It scans the cached alias items of one
        ''' fixed set and returns the second item of the first alias whose company and first item
        ''' match. If either input is 0 or no alias matches, the tax code is returned unchanged.
        ''' </summary>
        Protected Function GetTaxcodeAlias(ByVal tcid As Long, ByVal compid As Long) As Long
            If tcid <> 0 AndAlso compid <> 0 Then
                Dim tcaliases() As Long = Portal.Cache.GetCachedIDs("fc0e06c2-f565-428b-8a3b-87dbf9881942")
                For i As Integer = 0 To tcaliases.GetUpperBound(0)
                    If Portal.Cache.GetItemID(tcaliases(i), "[{ItemAlias_Company_ID}]") = compid _
                        AndAlso Portal.Cache.GetItemID(tcaliases(i), "[{ItemAlias_First_Item_ID}]") = tcid Then
                        tcid = Portal.Cache.GetItemID(tcaliases(i), "[{ItemAlias_Second_Item_ID}]")
                        Exit For
                    End If
                Next
            End If
            Return tcid
        End Function


        ''' <summary>
        ''' Same alias lookup as for tax codes, but over a separate cached set for financial
        ''' accounts, keyed by company and source account.
        ''' </summary>
        Protected Function GetFinancialAccountAlias(ByVal faid As Long, ByVal compid As Long) As Long
            If faid <> 0 AndAlso compid <> 0 Then
                Dim faaliases() As Long = Portal.Cache.GetCachedIDs("94800709-2e9a-4d03-8086-6595489a90e7")
                For i As Integer = 0 To faaliases.GetUpperBound(0)
                    If Portal.Cache.GetItemID(faaliases(i), "[{ItemAlias_Company_ID}]") = compid _
                        AndAlso Portal.Cache.GetItemID(faaliases(i), "[{ItemAlias_First_Item_ID}]") = faid Then
                        faid = Portal.Cache.GetItemID(faaliases(i), "[{ItemAlias_Second_Item_ID}]")
                        Exit For
                    End If
                Next
            End If
            Return faid
        End Function

        ''' <summary>
        ''' True only during the four writes at the end of SetPrizeAndDiscount. It is reset in
        ''' Finally even if a write throws. Being protected, it lets derived lines tell these
        ''' automatic writes apart from user edits in their change handlers.
        ''' </summary>
        Protected inCallSettingPriceAndDiscount As Boolean = False
        ''' <summary>
        ''' The price is always calculated first. With force it is applied. Without a host it is
        ''' applied unless the line is explicitly priced. With a host and explicit pricing, a
        ''' calculated price of 0 keeps the user's values. A current price above 0 that differs in
        ''' price or discount triggers a Yes/No prompt, and No keeps the user's values. A current
        ''' price of 0 accepts the calculation without asking.
        ''' </summary>
        Public Overridable Sub SetPrizeAndDiscount(Optional force As Boolean = False)
            Dim shouldSetPriceAndDiscount As Boolean = True

            Dim calculatedPrice = CalculatePriceAndDiscount()

            If force Then
                shouldSetPriceAndDiscount = True
            Else
                If Host Is Nothing Then
                    'calculate prize when user doesent change it
                    ' will be eliminated in the future.
                    If CBool(Properties(Prefix & "DocumentItem_ExplicitPrizing").Value) Then
                        shouldSetPriceAndDiscount = False
                    End If
                Else
                    If CBool(Properties(Prefix & "DocumentItem_ExplicitPrizing").Value) Then
                        If calculatedPrice.Price = 0 Then
                            shouldSetPriceAndDiscount = False
                        Else
                            Dim currentPrice = CDec(Properties(Prefix & "DocumentItem_Prize").Value)
                            Dim currentDiscountPercent = CDec(Properties(Prefix & "DocumentItem_DiscountPercent").Value)

                            If currentPrice > 0 Then
                                If currentPrice <> calculatedPrice.Price OrElse currentDiscountPercent <> calculatedPrice.DiscountPercent Then
                                    Dim errorText = String.Format(GetCaptionByKey("ShouldPriceBeChangedWithCalculatedValue"), calculatedPrice.Price, calculatedPrice.DiscountPercent)
                                    Dim errorTitle = GetCaptionByKey("ShouldPriceBeChangedWithCalculatedValueTitle")
                                    Dim result = MsgBox(errorText, errorTitle, MessageBoxStyle.Information, MessageBoxButtonStyle.YesNo)
                                    If result = MessageBoxButton.No Then
                                        shouldSetPriceAndDiscount = False
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            If shouldSetPriceAndDiscount Then
                Try
                    inCallSettingPriceAndDiscount = True
                    Properties(Prefix & "DocumentItem_Prize").Value = calculatedPrice.Price
                    Properties(Prefix & "DocumentItem_DiscountPercent").Value = calculatedPrice.DiscountPercent
                    Properties(Prefix & "DocumentItem_DiscountText").Value = calculatedPrice.DiscountText
                    ' Applying a calculated price clears the explicit-pricing flag. Later quantity
                    ' changes will then reprice without asking, until the user sets a price again.
                    Properties(Prefix & "DocumentItem_ExplicitPrizing").Value = False
                Finally
                    inCallSettingPriceAndDiscount = False
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Gathers the pricing inputs: product and variant from the line, everything else from the
        ''' header. The date is the document's value date when a Document exists and provides one,
        ''' otherwise the header's document date.
        ''' </summary>
        Protected Overridable Function CalculatePriceAndDiscount() As PriceAndDiscount
            Dim productId As Long = Properties(Prefix & "DocumentItem_Product_ID").ValueAsInt64
            Dim productVariantId As Long = Properties(Prefix & "DocumentItem_ProductVariant_ID").ValueAsInt64

            Dim accountId As Long = CLng(GetParentPropertyValue(Prefix & "Document_Account_ID"))
            Dim languageId As Long = CLng(GetParentPropertyValue(Prefix & "Document_Language_Dimension_ID"))
            Dim Quantity = Properties(Prefix & "DocumentItem_Quantity").ValueAsDecimal
            Dim CurrencyId As Long = CLng(GetParentPropertyValue(Prefix & "Document_Currency_ID"))
            Dim TaxcodeId As Long = CLng(GetParentPropertyValue(Prefix & "Document_Taxcode_ID"))
            Dim CompanyCurrencyId As Long = CLng(GetParentPropertyValue(Prefix & "Document_CC_Currency_ID"))

            Dim InputCurrencyRate As Decimal = CDec(GetParentPropertyValue(Prefix & "Document_Input_CurrencyRate"))
            Dim CurrencyRate As Decimal = CDec(GetParentPropertyValue(Prefix & "Document_CurrencyRate"))

            Dim PriceGroupId As Long = CLng(GetParentPropertyValue(Prefix & "Document_PrizeGroup_Dimension_ID"))
            Dim CompanyId As Long = CLng(GetParentPropertyValue(Prefix & "Document_Company_ID"))

            Dim documentDate As Date = If(Document?.DocumentValueDate, CDate(GetParentPropertyValue(Prefix & "Document_Date")))

            'determine price & discount
            If Me.IsSalesPrefix Then
                Dim Calculator = ContainerFactory.GetItem(Of ISalesPriceCalculator)()
                Dim parameters = New SalesPriceCalculatorParameters()
                parameters.ProductId = productId
                parameters.ProductVariantId = productVariantId
                parameters.CompanyId = CompanyId
                parameters.AccountId = accountId
                parameters.PriceGroupId = PriceGroupId
                parameters.LanguageId = languageId
                parameters.Date = documentDate
                parameters.Quantity = Quantity
                parameters.CurrencyId = CurrencyId
                parameters.CompanyCurrencyId = CompanyCurrencyId
                parameters.InputCurrencyRate = InputCurrencyRate
                parameters.CurrencyRate = CurrencyRate
                parameters.TaxCodeId = TaxcodeId
                Return Calculator.Calculate(parameters)
            Else
                Dim Calculator = ContainerFactory.GetItem(Of IPurchasePriceCalculator)()
                Dim parameters = New PurchasePriceCalculatorParameters()
                parameters.ProductId = productId
                parameters.ProductVariantId = productVariantId
                parameters.CompanyId = CompanyId
                parameters.AccountId = accountId
                parameters.LanguageId = languageId
                parameters.Date = documentDate
                parameters.Quantity = Quantity
                parameters.CurrencyId = CurrencyId
                parameters.CompanyCurrencyId = CompanyCurrencyId
                parameters.InputCurrencyRate = InputCurrencyRate
                parameters.CurrencyRate = CurrencyRate
                parameters.TaxCodeId = TaxcodeId
                Return Calculator.Calculate(parameters)
            End If
        End Function

        '--------------------------------------------------------------------------------------------------------------
        'update quantity at order
        '--------------------------------------------------------------------------------------------------------------
        Shared Sub UpdateQuantity(ByVal dbs As DBScript, ByVal prefix As String, ByVal DocumentCode As String, ByVal myID As String, Optional excludeID As Boolean = False)
            'Update quantity at order
            'delny...excludeid..ridden note that excludeid is for deleting a docitem before the deletion is
            'executed...we want to get a result with the current item without the quantity
            '############################################################################################################
            Dim AllDoc As String
            ' Holds either the literal "0", used when the line is being deleted, or a placeholder
            ' for this delivery note's counted quantity. The result is written into the lines that
            ' were created from this note.
            Dim DeliveredSelect As String
#Region "Delny to Invoice"
            ' Roll-up by document type. A delivery note updates delivered quantities on itself, on
            ' lines derived from it, and on its source order and offer lines. An invoice updates
            ' invoiced quantities on itself and on its source delivery note, order, offer and
            ' rental lines. Sales orders and offers only refresh their own statuses. After each
            ' target is updated, that target's document status is recalculated.
            Select Case DocumentCode
                Case "DeliveryNote"
                    ' When the note line is being deleted, lines derived from it are set to 0
                    ' delivered, and the sums below leave this line out.
                    If excludeID Then
                        DeliveredSelect = "0"
                    Else
                        ' The note line counts its own quantity as delivered only while its
                        ' document is in Shipping or Closed edit status. The LEFT JOIN with that
                        ' condition yields a NULL document otherwise, and the CASE turns that into
                        ' 0.
                        dbs.AddSelectFirstOf("DeliveredThis", "SELECT COALESCE(CASE WHEN " & prefix & "Document_ID IS NULL THEN 0 ELSE " & prefix & "DocumentItem_Quantity END,0) AS Quantity FROM terp" & prefix & "DocumentsItems LEFT JOIN terp" & prefix & "Documents ON " & prefix & "Document_ID=" & prefix & "DocumentItem_" & prefix & "Document_ID AND " & prefix & "Document_Edit_Status_Dimension_ID IN (" & DocumentEditStatus.ID.Shipping & ", " & DocumentEditStatus.ID.Closed & ") WHERE " & prefix & "DocumentItem_ID=" & myID)
                        DeliveredSelect = "[{ResultSet.DeliveredThis.Quantity}]"

                        dbs.AddSQL("UPDATE terp" & prefix & "DocumentsItems SET " & prefix & "DocumentItem_Delivered_Quantity=(" & DeliveredSelect & ") WHERE " & prefix & "DocumentItem_ID=" & myID)

                    End If


                    'Update Orders
                    '-------------------------------------------------------------------------------------------
                    dbs.AddSQL("UPDATE terp" & prefix & "DocumentsItems SET " & prefix & "DocumentItem_Delivered_Quantity = (" & DeliveredSelect & ") WHERE " & prefix & "DocumentItem_SourceDeliveryNote_" & prefix & "DocumentItem_ID=" & myID)
                    ' Lines that name this note line as their source delivery note get the same
                    ' delivered value. The documents holding those lines then get their delivery
                    ' status recalculated.
                    dbs.AddSelect("Doc", "SELECT " & prefix & "DocumentItem_" & prefix & "Document_ID AS Doc_ID FROM terp" & prefix & "DocumentsItems WHERE " & prefix & "DocumentItem_SourceDeliveryNote_" & prefix & "DocumentItem_ID=" & myID)
                    UpdateDocumentDeliveryStatusFromItems(dbs, prefix, "[{ResultSet.Doc.Doc_ID}]")

                    'Buglo e larguar, ja que no se pueden cargar 2 entregas <-> 1 pedido????
                    'Correcto, ahora se soportan tales casos porque 1 pedido se puede elaborar en varias veces,
                    ' creando entregas parciales
                    AllDoc = "SELECT COALESCE(SUM(" & prefix & "DocumentItem_Quantity),0) AS Quantity FROM terp" & prefix & "DocumentsItems" & " INNER JOIN terp" & prefix & "Documents ON " & prefix & "Document_ID=" & prefix & "DocumentItem_" & prefix & "Document_ID AND " & prefix & "Document_Edit_Status_Dimension_ID<>" & DocumentEditStatus.ID.Deleted &
                                          " WHERE " & prefix & "Document_BOID IN (" & SalesPurchaseDocuments.BOID(prefix) & ") AND " & prefix & "DocumentItem_BOID IN (" & SalesPurchaseDocumentsItems.BOID(prefix) & ")"
                    ' Sums the quantities of all non-deleted delivery-type lines that share this
                    ' line's source order line. Example: an order line delivered by notes of 4 and
                    ' 3 sums to 7; deleting the 3 with excludeID leaves 4.
                    AllDoc &= " AND " & prefix & "DocumentItem_SourceOrder_" & prefix & "DocumentItem_ID IN (SELECT " & prefix & "DocumentItem_SourceOrder_" & prefix & "DocumentItem_ID FROM terp" & prefix & "DocumentsItems WHERE " & prefix & "DocumentItem_ID=" & myID & ")"
                    If excludeID Then AllDoc &= " AND " & prefix & "DocumentItem_ID<>" & myID

                    dbs.AddSelectFirstOf("Delivered", AllDoc)
                    ' Writes the sum onto the source order line, then refreshes the delivery
                    ' status of that order's document.
                    dbs.AddSQL("UPDATE terp" & prefix & "DocumentsItems SET " & prefix & "DocumentItem_Delivered_Quantity = ([{ResultSet.Delivered.Quantity}]) WHERE " & prefix & "DocumentItem_ID =(SELECT " & prefix & "DocumentItem_SourceOrder_" & prefix & "DocumentItem_ID FROM terp" & prefix & "DocumentsItems WHERE " & prefix & "DocumentItem_ID=" & myID & ")")

                    dbs.AddSelect("Doc", "SELECT " & prefix & "DocumentItem_" & prefix & "Document_ID AS Doc_ID FROM terp" & prefix & "DocumentsItems WHERE " & prefix & "DocumentItem_ID =(SELECT " & prefix & "DocumentItem_SourceOrder_" & prefix & "DocumentItem_ID FROM terp" & prefix & "DocumentsItems WHERE " & prefix & "DocumentItem_ID=" & myID & ")")
                    UpdateDocumentDeliveryStatusFromItems(dbs, prefix, "[{ResultSet.Doc.Doc_ID}]")

                    'Update Offers
                    '-------------------------------------------------------------------------------------------
                    AllDoc = "SELECT COALESCE(SUM(" & prefix & "DocumentItem_Quantity),0) AS Quantity FROM terp" & prefix & "DocumentsItems" & " INNER JOIN terp" & prefix & "Documents ON " & prefix & "Document_ID=" & prefix & "DocumentItem_" & prefix & "Document_ID AND " & prefix & "Document_Edit_Status_Dimension_ID<>" & DocumentEditStatus.ID.Deleted &
                                          " WHERE " & prefix & "Document_BOID IN (" & SalesPurchaseDocuments.BOID(prefix) & ") AND " & prefix & "DocumentItem_BOID IN (" & SalesPurchaseDocumentsItems.BOID(prefix) & ")"
                    ' Same roll-up for the source offer line: all non-deleted lines sharing it are
                    ' summed and written to the offer line's delivered quantity.
                    AllDoc &= " AND " & prefix & "DocumentItem_SourceOffer_" & prefix & "DocumentItem_ID IN (SELECT " & prefix & "DocumentItem_SourceOffer_" & prefix & "DocumentItem_ID FROM terp" & prefix & "DocumentsItems WHERE " & prefix & "DocumentItem_ID=" & myID & ")"
                    If excludeID Then AllDoc &= " AND " & prefix & "DocumentItem_ID<>" & myID

                    dbs.AddSelectFirstOf("Delivered2", AllDoc)
                    dbs.AddSQL("UPDATE terp" & prefix & "DocumentsItems SET " & prefix & "DocumentItem_Delivered_Quantity = ([{ResultSet.Delivered2.Quantity}]) WHERE " & prefix & "DocumentItem_ID =(SELECT " & prefix & "DocumentItem_SourceOffer_" & prefix & "DocumentItem_ID FROM terp" & prefix & "DocumentsItems WHERE " & prefix & "DocumentItem_ID=" & myID & ")")

                    dbs.AddSelect("Doc2", "SELECT " & prefix & "DocumentItem_" & prefix & "Document_ID AS Doc_ID FROM terp" & prefix & "DocumentsItems WHERE " & prefix & "DocumentItem_ID =(SELECT " & prefix & "DocumentItem_SourceOffer_" & prefix & "DocumentItem_ID FROM terp" & prefix & "DocumentsItems WHERE " & prefix & "DocumentItem_ID=" & myID & ")")
                    UpdateDocumentDeliveryStatusFromItems(dbs, prefix, "[{ResultSet.Doc2.Doc_ID}]")
                    '############################################################################################################
#End Region
                ' For invoices, the line's own invoiced quantity is set to its quantity while its
                ' document is not deleted, and 0 otherwise. Then, for each source kind, the
                ' quantities of all non-deleted invoice lines sharing that source are summed onto
                ' the source line, and the source document's invoice status is refreshed.
                Case "Invoice"
#Region "Invoice to delny, order and offer: Update quantity at order"
                    'Formel generisch, vorausgesetzt dass ein Kundenbestellung immer zu einer Kundenrechnung und die Kundenrechnung ein oder mehrere Kundenbestellungen bezieht,
                    '###########################################################################################################
#Region "SalesDocumentsItems"
                    dbs.AddSQL("UPDATE terp" & prefix & "DocumentsItems SET " & prefix & "DocumentItem_Invoiced_Quantity=COALESCE(CASE WHEN " & prefix & "Document_ID IS NULL THEN 0 ELSE " & prefix & "DocumentItem_Quantity END,0) FROM terp" & prefix & "DocumentsItems LEFT JOIN terp" & prefix & "Documents ON " & prefix & "Document_ID=" & prefix & "DocumentItem_" & prefix & "Document_ID AND " & prefix & "Document_Edit_Status_Dimension_ID<>" & DocumentEditStatus.ID.Deleted & " WHERE " & prefix & "DocumentItem_ID=" & myID)

#End Region

#Region "Update Sum of all existing delny at SalesDocument order"
                    'All Delny Across all Orders inside the system
                    '### Update Delny
                    AllDoc = "SELECT COALESCE(SUM(" & prefix & "DocumentItem_Quantity),0) AS Quantity FROM terp" & prefix & "DocumentsItems" & " INNER JOIN terp" & prefix & "Documents ON " & prefix & "Document_ID=" & prefix & "DocumentItem_" & prefix & "Document_ID AND " & prefix & "Document_Edit_Status_Dimension_ID<>" & DocumentEditStatus.ID.Deleted &
                                  " WHERE " & prefix & "Document_BOID IN (" & SalesPurchaseDocuments.BOID.Invoices(prefix) & ") AND " & prefix & "DocumentItem_BOID IN (" & SalesPurchaseDocumentsItems.BOID(prefix) & ")"
                    ' Here the source is matched with "=" against a single subquery value, not
                    ' with IN as in the delivery note branch. A line without a source delivery
                    ' note makes the comparison NULL, so nothing is summed or updated.
                    AllDoc &= " AND " & prefix & "DocumentItem_SourceDeliveryNote_" & prefix & "DocumentItem_ID=(SELECT " & prefix & "DocumentItem_SourceDeliveryNote_" & prefix & "DocumentItem_ID FROM terp" & prefix & "DocumentsItems WHERE " & prefix & "DocumentItem_ID=" & myID & ")"
                    If excludeID Then AllDoc &= " AND " & prefix & "DocumentItem_ID<>" & myID

                    dbs.AddSelectFirstOf("Delivered", AllDoc)
                    dbs.AddSQL("UPDATE terp" & prefix & "DocumentsItems SET " & prefix & "DocumentItem_Invoiced_Quantity = ([{ResultSet.Delivered.Quantity}]) WHERE " & prefix & "DocumentItem_ID =(SELECT " & prefix & "DocumentItem_SourceDeliveryNote_" & prefix & "DocumentItem_ID FROM terp" & prefix & "DocumentsItems WHERE " & prefix & "DocumentItem_ID=" & myID & ")")

                    dbs.AddSelect("DNDoc", "SELECT " & prefix & "DocumentItem_" & prefix & "Document_ID AS Doc_ID FROM terp" & prefix & "DocumentsItems WHERE " & prefix & "DocumentItem_ID =(SELECT " & prefix & "DocumentItem_SourceDeliveryNote_" & prefix & "DocumentItem_ID FROM terp" & prefix & "DocumentsItems WHERE " & prefix & "DocumentItem_ID=" & myID & ")")
                    UpdateDocumentInvoiceStatusFromItems(dbs, prefix, "[{ResultSet.DNDoc.Doc_ID}]")

                    'All Delny Across all Orders inside the system
                    '### Update Order
                    AllDoc = "SELECT COALESCE(SUM(" & prefix & "DocumentItem_Quantity),0) AS Quantity FROM terp" & prefix & "DocumentsItems" & " INNER JOIN terp" & prefix & "Documents ON " & prefix & "Document_ID=" & prefix & "DocumentItem_" & prefix & "Document_ID AND " & prefix & "Document_Edit_Status_Dimension_ID<>" & DocumentEditStatus.ID.Deleted &
                                  " WHERE " & prefix & "Document_BOID IN (" & SalesPurchaseDocuments.BOID.Invoices(prefix) & ") AND " & prefix & "DocumentItem_BOID IN (" & SalesPurchaseDocumentsItems.BOID(prefix) & ")"
                    AllDoc &= " AND " & prefix & "DocumentItem_SourceOrder_" & prefix & "DocumentItem_ID=(SELECT " & prefix & "DocumentItem_SourceOrder_" & prefix & "DocumentItem_ID FROM terp" & prefix & "DocumentsItems WHERE " & prefix & "DocumentItem_ID=" & myID & ")"
                    If excludeID Then AllDoc &= " AND " & prefix & "DocumentItem_ID<>" & myID

                    ' The result name "Delivered" is reused from the delivery note roll-up just
                    ' above. Its placeholder is read by the update that immediately follows this
                    ' select.
                    dbs.AddSelectFirstOf("Delivered", AllDoc)
                    dbs.AddSQL("UPDATE terp" & prefix & "DocumentsItems SET " & prefix & "DocumentItem_Invoiced_Quantity = ([{ResultSet.Delivered.Quantity}]) WHERE " & prefix & "DocumentItem_ID =(SELECT " & prefix & "DocumentItem_SourceOrder_" & prefix & "DocumentItem_ID FROM terp" & prefix & "DocumentsItems WHERE " & prefix & "DocumentItem_ID=" & myID & ")")

                    dbs.AddSelect("OrderDoc", "SELECT " & prefix & "DocumentItem_" & prefix & "Document_ID AS Doc_ID FROM terp" & prefix & "DocumentsItems WHERE " & prefix & "DocumentItem_ID =(SELECT " & prefix & "DocumentItem_SourceOrder_" & prefix & "DocumentItem_ID FROM terp" & prefix & "DocumentsItems WHERE " & prefix & "DocumentItem_ID=" & myID & ")")
                    UpdateDocumentInvoiceStatusFromItems(dbs, prefix, "[{ResultSet.OrderDoc.Doc_ID}]")

#End Region
                    'All Invoices Across all Offers inside the system
                    '### Update Offer
                    AllDoc = "SELECT COALESCE(SUM(" & prefix & "DocumentItem_Quantity),0) AS Quantity FROM terp" & prefix & "DocumentsItems" & " INNER JOIN terp" & prefix & "Documents ON " & prefix & "Document_ID=" & prefix & "DocumentItem_" & prefix & "Document_ID AND " & prefix & "Document_Edit_Status_Dimension_ID<>" & DocumentEditStatus.ID.Deleted &
                                  " WHERE " & prefix & "Document_BOID IN (" & SalesPurchaseDocuments.BOID.Invoices(prefix) & ") AND " & prefix & "DocumentItem_BOID IN (" & SalesPurchaseDocumentsItems.BOID(prefix) & ")"
                    AllDoc &= " AND " & prefix & "DocumentItem_SourceOffer_" & prefix & "DocumentItem_ID=(SELECT " & prefix & "DocumentItem_SourceOffer_" & prefix & "DocumentItem_ID FROM terp" & prefix & "DocumentsItems WHERE " & prefix & "DocumentItem_ID=" & myID & ")"
                    If excludeID Then AllDoc &= " AND " & prefix & "DocumentItem_ID<>" & myID

                    dbs.AddSelectFirstOf("Delivered2", AllDoc)
                    dbs.AddSQL("UPDATE terp" & prefix & "DocumentsItems SET " & prefix & "DocumentItem_Invoiced_Quantity = ([{ResultSet.Delivered2.Quantity}]) WHERE " & prefix & "DocumentItem_ID =(SELECT " & prefix & "DocumentItem_SourceOffer_" & prefix & "DocumentItem_ID FROM terp" & prefix & "DocumentsItems WHERE " & prefix & "DocumentItem_ID=" & myID & ")")

                    dbs.AddSelect("OfferDoc", "SELECT " & prefix & "DocumentItem_" & prefix & "Document_ID AS Doc_ID FROM terp" & prefix & "DocumentsItems WHERE " & prefix & "DocumentItem_ID =(SELECT " & prefix & "DocumentItem_SourceOffer_" & prefix & "DocumentItem_ID FROM terp" & prefix & "DocumentsItems WHERE " & prefix & "DocumentItem_ID=" & myID & ")")
                    UpdateDocumentInvoiceStatusFromItems(dbs, prefix, "[{ResultSet.OfferDoc.Doc_ID}]")
#End Region
#Region "Rental"
                    'All Invoices Across all Rented inside the system
                    '### Update Rented
                    AllDoc = "SELECT COALESCE(SUM(" & prefix & "DocumentItem_Quantity),0) AS Quantity FROM terp" & prefix & "DocumentsItems" & " INNER JOIN terp" & prefix & "Documents ON " & prefix & "Document_ID=" & prefix & "DocumentItem_" & prefix & "Document_ID AND " & prefix & "Document_Edit_Status_Dimension_ID<>" & DocumentEditStatus.ID.Deleted &
                                  " WHERE " & prefix & "Document_BOID IN (" & SalesPurchaseDocuments.BOID.Invoices(prefix) & ") AND " & prefix & "DocumentItem_BOID IN (" & SalesPurchaseDocumentsItems.BOID(prefix) & ")"
                    AllDoc &= " AND " & prefix & "DocumentItem_SourceRental_" & prefix & "DocumentItem_ID=(SELECT " & prefix & "DocumentItem_SourceRental_" & prefix & "DocumentItem_ID FROM terp" & prefix & "DocumentsItems WHERE " & prefix & "DocumentItem_ID=" & myID & ")"
                    If excludeID Then AllDoc &= " AND " & prefix & "DocumentItem_ID<>" & myID

                    ' Rental sources are rolled up the same way. This only happens in the invoice
                    ' branch; delivery notes do not update rental lines.
                    dbs.AddSelectFirstOf("Rented", AllDoc)
                    dbs.AddSQL("UPDATE terp" & prefix & "DocumentsItems SET " & prefix & "DocumentItem_Invoiced_Quantity = ([{ResultSet.Rented.Quantity}]) WHERE " & prefix & "DocumentItem_ID =(SELECT " & prefix & "DocumentItem_SourceRental_" & prefix & "DocumentItem_ID FROM terp" & prefix & "DocumentsItems WHERE " & prefix & "DocumentItem_ID=" & myID & ")")

                    dbs.AddSelect("RentalDoc", "SELECT " & prefix & "DocumentItem_" & prefix & "Document_ID AS Doc_ID FROM terp" & prefix & "DocumentsItems WHERE " & prefix & "DocumentItem_ID =(SELECT " & prefix & "DocumentItem_SourceRental_" & prefix & "DocumentItem_ID FROM terp" & prefix & "DocumentsItems WHERE " & prefix & "DocumentItem_ID=" & myID & ")")
                    UpdateDocumentInvoiceStatusFromItems(dbs, prefix, "[{ResultSet.RentalDoc.Doc_ID}]")
#End Region
                ' Only sales orders and offers act here, and only when the delivery note
                ' dependency restriction setting is off. They then refresh their own document's
                ' delivery and invoice status. Purchase orders and offers queue nothing.
                Case "Order", "Offer" 'Update delny, invoice, scheld status
                    '############################################################################################################
                    If "Sales".Equals(prefix, System.StringComparison.InvariantCultureIgnoreCase) AndAlso Not Constants.Sales.Registry.DeliveryNoteWithDependenciesRestrictionsSetting.Value Then
                        dbs.AddSelect("Doc", "SELECT " & prefix & "DocumentItem_" & prefix & "Document_ID AS Doc_ID FROM terp" & prefix & "DocumentsItems WHERE " & prefix & "DocumentItem_ID=" & myID)
                        UpdateDocumentDeliveryStatusFromItems(dbs, prefix, "[{ResultSet.Doc.Doc_ID}]")
                        UpdateDocumentInvoiceStatusFromItems(dbs, prefix, "[{ResultSet.Doc.Doc_ID}]")
                    End If
            End Select


        End Sub
#End Region

#Region "Amount"
        ''' <summary>
        ''' Recalculates the line amounts. Example with 2 decimals: quantity 3, price 19.99 and 10 %
        ''' discount give a gross of 59.97 and a discount of 6.00 (5.997 rounded), so the effective
        ''' amount is 53.97. With a price dimension of 100, quantity 250 at 4.00 gives 1000.00 / 100
        ''' = 10.00. Option lines on sales documents get 0.
        ''' </summary>
        Public Overridable Sub UpdateAmount()
            If m_UpdatingAmount Then Return
            m_UpdatingAmount = True

            ' Every intermediate value is rounded to the decimal places of the document currency.
            ' Math.Round on Decimal rounds midpoints to even by default.
            Dim decimalplaces As Integer = CurrencyCalculatorFactory.Instance.GetCurrency(CLng(GetParentPropertyValue(Prefix & "Document_Currency_ID"))).DecimalPlaces

            Dim tmpA, tmpD As Decimal

            If Properties.Exists("SalesDocumentItem_IsOption") AndAlso CBool(Properties("SalesDocumentItem_IsOption").Value) Then
                tmpA = 0
            Else
                tmpA = Math.Round(CDec(Properties(Prefix & "DocumentItem_Quantity").Value) * CDec(Properties(Prefix & "DocumentItem_Prize").Value), decimalplaces)
            End If
            ' The discount is rounded on its own, from the already rounded gross amount, before
            ' both are scaled by the price dimension.
            tmpD = Math.Round(tmpA * CDec(Properties(Prefix & "DocumentItem_DiscountPercent").Value) / 100, decimalplaces)

            'Einheit Feld
            Dim prizedim As Decimal = CDec(Properties(Prefix & "DocumentItem_PrizeDimension").Value)
            If prizedim > 0 Then
                tmpA = Math.Round(tmpA / prizedim, decimalplaces)
                tmpD = Math.Round(tmpD / prizedim, decimalplaces)
            End If

            Dim effectiveAmount As Decimal
            Dim effectiveAmountTax As Decimal

            ' The effective amount is gross minus discount. The stored AmountDiscount is computed
            ' later as effective minus gross, so a discount of 6.00 is stored as -6.00.
            effectiveAmount = tmpA - tmpD

            Dim taxcalculator As ITaxCalculator = ContainerFactory.GetItem(Of ITaxCalculator)()
            Dim taxcodeId = Properties(Prefix & "DocumentItem_Taxcode_ID").ValueAsInt64
            ' For inclusive tax codes, the effective amount already contains tax. The tax from
            ' GetTaxGross is taken out for Amount, while AmountDisplay keeps the full figure. For
            ' other tax codes, Amount and AmountDisplay both equal the effective amount, and the
            ' tax from GetTaxNet comes on top.
            If taxcalculator.IsInclusive(taxcodeId) Then
                effectiveAmountTax = taxcalculator.GetTaxGross(taxcodeId, effectiveAmount)
                Me.Properties(Prefix & "DocumentItem_AmountBeforeDiscount").ManagedValue = tmpA
                Me.Properties(Prefix & "DocumentItem_Amount").ManagedValue = effectiveAmount - effectiveAmountTax
                Me.Properties(Prefix & "DocumentItem_AmountDisplay").ManagedValue = effectiveAmount
                Me.Properties(Prefix & "DocumentItem_AmountTax").ManagedValue = effectiveAmountTax
            Else
                effectiveAmountTax = taxcalculator.GetTaxNet(taxcodeId, effectiveAmount)
                Me.Properties(Prefix & "DocumentItem_AmountBeforeDiscount").ManagedValue = tmpA
                Me.Properties(Prefix & "DocumentItem_Amount").ManagedValue = effectiveAmount
                Me.Properties(Prefix & "DocumentItem_AmountDisplay").ManagedValue = effectiveAmount
                Me.Properties(Prefix & "DocumentItem_AmountTax").ManagedValue = effectiveAmountTax
            End If


            'AmountDiscount
            Me.Properties(Prefix & "DocumentItem_AmountDiscount").ManagedValue = effectiveAmount - tmpA

            'weight
            Dim producWeight As Decimal = 0

            Dim productVariantId As Long
            productVariantId = CLng(Me.Properties(Prefix & "DocumentItem_ProductVariant_ID").Value)

            ' Weight is quantity times unit factor times variant weight. Example: 3 × 12 × 0.5
            ' gives 18. Without a variant the weight is 0. The variant weight comes from the
            ' cached product row, or from a direct query when no product data is loaded.
            If productVariantId <> 0 Then
                Dim variantWeight As Decimal = 0
                Dim quantity As Decimal = CDec(Me.Properties(Prefix & "DocumentItem_Quantity").Value)
                Dim unitFactor As Decimal = CDec(Me.Properties(Prefix & "DocumentItem_UnitFactor").Value)
                If ProductInfo IsNot Nothing Then
                    variantWeight = CDec(ProductInfo.GetValue("ProductVariant_Weight"))
                Else
                    variantWeight = CDec(Portal.GetSQLValue("SELECT ProductVariant_Weight FROM terpProductsVariants WHERE ProductVariant_ID = " & productVariantId))
                End If
                producWeight = quantity * unitFactor * variantWeight
            End If
            Me.Properties(Prefix & "DocumentItem_Weight").ManagedValue = producWeight

            ' Clears the guard so the next property change can recalculate again.
            m_UpdatingAmount = False
        End Sub

        ''' <summary>
        ''' Picks the rate for the line's account currency. It is 1 for the base currency, the
        ''' header's document, company or FAC rate when the currency matches one of those, and
        ''' otherwise an exchange rate looked up for the company on the document date. With no
        ''' account currency the stored rate is kept. Amount and tax are then converted one by one.
        ''' </summary>
        Public Overrides Sub UpdateCurrencyAmounts()
            'UpdateCurrencyRate
            Dim fac_currency_id As Long = CLng(Me.Properties(Prefix & "DocumentItem_FAC_Currency_ID").Value)
            If fac_currency_id <> 0 Then
                Dim rate As Decimal
                If fac_currency_id = CurrencyCalculatorFactory.Instance.BaseCurrency.Id Then
                    rate = 1
                ElseIf fac_currency_id = CLng(GetParentPropertyValue(Prefix & "Document_Currency_ID")) Then
                    rate = CDec(GetParentPropertyValue(Prefix & "Document_CurrencyRate"))
                ElseIf fac_currency_id = CLng(GetParentPropertyValue(Prefix & "Document_CC_Currency_ID")) Then
                    rate = CDec(GetParentPropertyValue(Prefix & "Document_CC_CurrencyRate"))
                ElseIf fac_currency_id = CLng(GetParentPropertyValue(Prefix & "Document_FAC_Currency_ID")) Then
                    rate = CDec(GetParentPropertyValue(Prefix & "Document_FAC_CurrencyRate"))
                Else
                    rate = CurrencyCalculatorFactory.Instance.GetExchangeRate(fac_currency_id, CLng(GetParentPropertyValue(Prefix & "Document_Company_ID")), CDate(GetParentPropertyValue(Prefix & "Document_Date")))
                End If

                Me.Properties(Prefix & "DocumentItem_FAC_CurrencyRate").ManagedValue = rate
            End If

            UpdateCurrencyAmount(Me.Properties(Prefix & "DocumentItem_Amount"))
            UpdateCurrencyAmount(Me.Properties(Prefix & "DocumentItem_AmountTax"))
        End Sub
#End Region

#Region "Calculate/Control delivery/invoice status"
        ''' <summary>
        ''' Aktualisiert den Lieferstatus des <see cref="Document"/> mit der angegebenen ID.
        ''' </summary>
        Public Shared Sub UpdateDocumentDeliveryStatusFromItems(ByVal dbs As DBScript, ByVal prefix As String, ByVal docID As String)
            ' Queues three counts over the product lines of one document: lines that need
            ' delivery, such lines with a positive quantity not fully delivered, and lines with
            ' any delivered quantity. From these it sets the document's delivery status and then
            ' its edit status. The document ID is usually a result placeholder from the calling
            ' roll-up.
            Dim products_boid As String = "0"
            If String.Equals(prefix, "sales", System.StringComparison.InvariantCultureIgnoreCase) Then
                products_boid = SalesDocumentsItems.BOID.Products
            Else
                products_boid = PurchaseDocumentsItems.BOID.Products
            End If

            Dim sqlbase As String = "SELECT COALESCE(COUNT(" & prefix & "DocumentItem_ID),0) AS Cnt" _
                                    & " FROM terp" & prefix & "DocumentsItems" _
                                    & " INNER JOIN terp" & prefix & "Documents" _
                                    & " ON " & prefix & "Document_ID=" & prefix & "DocumentItem_" & prefix & "Document_ID" _
                                    & " WHERE " & prefix & "DocumentItem_BOID IN (" & products_boid & ")" _
                                    & " AND " & prefix & "Document_ID=" & docID

            Dim delprodFilter As String = String.Empty

            delprodFilter &= "("

            delprodFilter &= prefix & "DocumentItem_RequiresDelivery=1" _
                                & " OR " & prefix & "DocumentItem_Delivered_Quantity>0" _
                                & " OR ("
            ' Third sales criterion: lines of one specific item type whose variant is not in a
            ' given business object member set also count as needing delivery, but only once some
            ' line of this document has a delivered quantity. Purchase documents use only the
            ' RequiresDelivery flag.
            delprodFilter &= prefix & "DocumentItem_BOID=" & dbs.Portal.GetItemIDbyGUID("2302b62e-6a2e-4d5c-b2de-599054c823e8")
            delprodFilter &= " AND NOT EXISTS (SELECT 1 FROM terpProductsVariants WHERE ProductVariant_BOID IN ("
            delprodFilter &= dbs.Portal.Application.StartItem.ReplaceSQL("[{GetBusinessObjectMemberIDs(aa88bfc9-a73c-4687-ad8d-79909dac492e)}]")
            delprodFilter &= ") AND ProductVariant_ID = " & prefix & "DocumentItem_ProductVariant_ID)"
            delprodFilter &= " AND EXISTS (SELECT 1 FROM terp" & prefix & "DocumentsItems AS orderitems WHERE orderitems." & prefix & "DocumentItem_" & prefix & "Document_ID = " & docID & " AND " & prefix & "DocumentItem_Delivered_Quantity>0)"
            delprodFilter &= ")"

            delprodFilter &= ")"

            Dim del_count_sql As String = Nothing
            If String.Equals(prefix, "sales", System.StringComparison.InvariantCultureIgnoreCase) Then
                del_count_sql = sqlbase & " AND " & delprodFilter
            Else ' Purchase
                del_count_sql = sqlbase & " AND " & prefix & "DocumentItem_RequiresDelivery=1"
            End If
            dbs.AddSelect("DeliveryCount", del_count_sql)

            Dim del_prod_sql As String = sqlbase & " AND ("
            If String.Equals(prefix, "sales", System.StringComparison.InvariantCultureIgnoreCase) Then
                del_prod_sql &= delprodFilter
            Else ' Purchase
                del_prod_sql &= prefix & "DocumentItem_RequiresDelivery=1 OR " & prefix & "DocumentItem_Delivered_Quantity>0"
            End If
            del_prod_sql &= ") AND " & prefix & "DocumentItem_Quantity>0 AND " & prefix & "DocumentItem_Delivered_Quantity<" & prefix & "DocumentItem_Quantity"
            dbs.AddSelect("DeliveryIncompleteCount", del_prod_sql)

            Dim del_started_sql As String = sqlbase & " AND " & prefix & "DocumentItem_Quantity>0 AND " & prefix & "DocumentItem_Delivered_Quantity>0"
            dbs.AddSelect("DeliveryStartedCount", del_started_sql)

            ' No relevant lines at all give NULL. No incomplete lines give Complete. Nothing
            ' needed and nothing started gives NeedsNoDelivery. Lines needed but none started give
            ' NotDelivered. Anything else is Partial. Example: three lines needing delivery, one
            ' fully delivered: 3 needed, 2 incomplete, 1 started, so Partial. Forced-complete
            ' documents and documents outside Editing, Released or Closed keep their status.
            dbs.AddSQL("UPDATE terp" & prefix & "Documents" _
                & " SET " & prefix & "Document_Delivery_Status_Dimension_ID=" _
                & "CASE " _
                & " WHEN [{ResultSet.DeliveryIncompleteCount.Cnt}]=0 AND [{ResultSet.DeliveryCount.Cnt}]=0 AND [{ResultSet.DeliveryStartedCount.Cnt}]=0" _
                & " THEN NULL" _
                & " WHEN [{ResultSet.DeliveryIncompleteCount.Cnt}]=0" _
                & " THEN " & DeliveryStatus.ID.Complete _
                & " WHEN [{ResultSet.DeliveryCount.Cnt}]=0 AND [{ResultSet.DeliveryStartedCount.Cnt}]=0" _
                & " THEN " & DeliveryStatus.ID.NeedsNoDelivery _
                & " WHEN [{ResultSet.DeliveryStartedCount.Cnt}]=0 AND [{ResultSet.DeliveryCount.Cnt}]>0" _
                & " THEN " & DeliveryStatus.ID.NotDelivered _
                & " ELSE " & DeliveryStatus.ID.Partial _
                & " END" _
                & " WHERE COALESCE(" & prefix & "Document_Delivery_Status_Dimension_ID,0) NOT IN (" & DeliveryStatus.ID.ForcedComplete & ")" _
                & " AND " & prefix & "Document_Edit_Status_Dimension_ID IN (" & DocumentEditStatus.ID.Editing & "," & DocumentEditStatus.ID.Released & "," & DocumentEditStatus.ID.Closed & ")" _
                & " AND " & prefix & "Document_ID=" & docID)

            ' The document is closed when both the invoice and the delivery status are finished or
            ' empty; offers that are already closed stay closed. A Delivering delivery status
            ' gives Delivering edit status. Sales orders and quotes that are in process stay in
            ' process while the restriction setting is off. Everything else becomes Released. Only
            ' non-invoice documents in Delivering, Released or Closed status are touched.
            dbs.AddSQL("UPDATE terp" & prefix & "Documents" _
                & " SET " & prefix & "Document_Edit_Status_Dimension_ID=" _
                & "CASE " _
                & " WHEN COALESCE(" & prefix & "Document_Invoice_Status_Dimension_ID,0) IN (0," & InvoiceStatus.ID.ForcedComplete & "," & InvoiceStatus.ID.Complete & "," & InvoiceStatus.ID.InvoiceCreated & ")" _
                & " AND COALESCE(" & prefix & "Document_Delivery_Status_Dimension_ID,0) IN (0," & DeliveryStatus.ID.ForcedComplete & "," & DeliveryStatus.ID.Complete & "," & DeliveryStatus.ID.NeedsNoDelivery & ")" _
                & " THEN " & DocumentEditStatus.ID.Closed _
                & " WHEN " & prefix & "Document_Edit_Status_Dimension_ID=" & DocumentEditStatus.ID.Closed _
                & " AND " & prefix & "Document_BOID=" & SalesDocuments.BOID.Offers _
                & " THEN " & DocumentEditStatus.ID.Closed _
                & " WHEN " & prefix & "Document_Delivery_Status_Dimension_ID=" & DeliveryStatus.ID.Delivering _
                & " THEN " & DocumentEditStatus.ID.Delivering _
                & " WHEN " & CDBStr(Constants.Sales.Registry.DeliveryNoteWithDependenciesRestrictionsSetting.Value) & "=0 AND " & prefix & "Document_Edit_Status_Dimension_ID=" & Constants.Sales.Dimensions.EditStatusInProcess.Id & " AND " & prefix & "Document_BOID IN (" & Constants.Sales.Objects.Order.Id & ", " & Constants.Sales.Objects.Quote.Id & ")" _
                & " THEN " & Constants.Sales.Dimensions.EditStatusInProcess.Id _
                & " ELSE " & DocumentEditStatus.ID.Released _
                & " END" _
                & " WHERE " & prefix & "Document_Edit_Status_Dimension_ID IN (" & DocumentEditStatus.ID.Delivering & "," & DocumentEditStatus.ID.Released & "," & DocumentEditStatus.ID.Closed & ")" _
                & " AND " & prefix & "Document_ID=" & docID _
                & " AND " & prefix & "Document_BOID IN (" & SalesDocuments.BOID.NotInvoices & ")")

            ' Posts an update event for the document so open views refresh after the script has
            ' run.
            dbs.Portal.PostServerEvent(dbs, ServerEventEnum.UpdateEvent, docID, "", Long.MaxValue, Long.MaxValue)
        End Sub

        ''' <summary>
        ''' Aktualisiert den Rechnungsstatus des <see cref="Document"/> mit der angegebenen ID.
        ''' </summary>
        Public Shared Sub UpdateDocumentInvoiceStatusFromItems(ByVal dbs As DBScript, ByVal prefix As String, ByVal docID As String)
            ' Queues three selects over the document's product lines: all lines together with
            ' their total invoiced quantity, lines invoiced below their quantity, and lines with a
            ' positive quantity that have been invoiced at all. The matching sales or purchase
            ' in-process status limits the edit-status update below.
            Dim products_BOID = "0"
            Dim documentStatus As String = ""
            If String.Equals(prefix, "sales", System.StringComparison.InvariantCultureIgnoreCase) Then
                products_BOID = SalesDocumentsItems.BOID.Products
                documentStatus = CStr(BusinessSuite.Sales.Documents.DocumentBase.DocumentStatus.ID.InProcess)
            Else
                products_BOID = PurchaseDocumentsItems.BOID.Products
                documentStatus = CStr(BusinessSuite.Purchase.Documents.DocumentBase.DocumentStatus.ID.InProcess)
            End If

            Dim sqlbase As String = "SELECT COALESCE(COUNT(" & prefix & "DocumentItem_ID),0) AS Cnt, COALESCE(SUM(" & prefix & "DocumentItem_Invoiced_Quantity),0) AS TotalInvoicedQuantity" _
                                    & " FROM terp" & prefix & "DocumentsItems" _
                                    & " INNER JOIN terp" & prefix & "Documents" _
                                    & " ON " & prefix & "Document_ID=" & prefix & "DocumentItem_" & prefix & "Document_ID" _
                                    & " WHERE " & prefix & "DocumentItem_BOID IN (" & products_BOID & ")" _
                                    & " AND " & prefix & "Document_ID=" & docID


            dbs.AddSelect("InvoiceCount", sqlbase)
            dbs.AddSelect("InvoiceIncompleteCount", sqlbase & " AND " & prefix & "DocumentItem_Invoiced_Quantity<" & prefix & "DocumentItem_Quantity")
            dbs.AddSelect("InvoiceStartedCount", sqlbase & " AND " & prefix & "DocumentItem_Quantity>0 AND " & prefix & "DocumentItem_Invoiced_Quantity>0")

            ' Complete requires no incomplete lines plus either some invoiced quantity or a
            ' non-zero document total. Lines present but none started give NotInvoiced, and
            ' anything else gives Partial. Example: quantities 5 and 3 invoiced as 5 and 0 give 1
            ' incomplete and 1 started, so Partial. Documents with no invoice status, or one that
            ' is ForcedComplete or InvoiceCreated, are left unchanged.
            dbs.AddSQL("UPDATE terp" & prefix & "Documents" _
                & " SET " & prefix & "Document_Invoice_Status_Dimension_ID=" _
                & "CASE " _
                & " WHEN [{ResultSet.InvoiceIncompleteCount.Cnt}]=0 AND ([{ResultSet.InvoiceCount.TotalInvoicedQuantity}]>0 OR " & prefix & "Document_AmountTotal <> 0)" _
                & " THEN " & InvoiceStatus.ID.Complete _
                & " WHEN [{ResultSet.InvoiceStartedCount.Cnt}]=0 AND [{ResultSet.InvoiceCount.Cnt}]>0" _
                & " THEN " & InvoiceStatus.ID.NotInvoiced _
                & " ELSE " & InvoiceStatus.ID.Partial _
                & " END" _
                & " WHERE COALESCE(" & prefix & "Document_Invoice_Status_Dimension_ID,0) NOT IN (0," & InvoiceStatus.ID.ForcedComplete & " ," & InvoiceStatus.ID.InvoiceCreated & ")" _
                & " AND " & prefix & "Document_Edit_Status_Dimension_ID IN (" & DocumentEditStatus.ID.Editing & "," & DocumentEditStatus.ID.Released & "," & DocumentEditStatus.ID.Closed & "," & DocumentEditStatus.ID.Delivering & "," & DocumentEditStatus.ID.Shipping & ")" _
                & " AND " & prefix & "Document_ID=" & docID)

            ' Same closing rules as for delivery, without the Delivering case. It applies only to
            ' documents in Editing, Released or Closed edit status whose document status is the
            ' in-process value of their side.
            dbs.AddSQL("UPDATE terp" & prefix & "Documents" _
                & " SET " & prefix & "Document_Edit_Status_Dimension_ID=" _
                & "CASE " _
                & " WHEN " & prefix & "Document_Invoice_Status_Dimension_ID IN (" & InvoiceStatus.ID.ForcedComplete & "," & InvoiceStatus.ID.Complete & "," & InvoiceStatus.ID.InvoiceCreated & ")" _
                & " AND COALESCE(" & prefix & "Document_Delivery_Status_Dimension_ID,0) IN (0," & DeliveryStatus.ID.ForcedComplete & "," & DeliveryStatus.ID.Complete & "," & DeliveryStatus.ID.NeedsNoDelivery & ")" _
                & " THEN " & DocumentEditStatus.ID.Closed _
                & " WHEN " & prefix & "Document_Edit_Status_Dimension_ID=" & DocumentEditStatus.ID.Closed _
                & " AND " & prefix & "Document_BOID=" & SalesDocuments.BOID.Offers _
                & " THEN " & DocumentEditStatus.ID.Closed _
                & " WHEN " & CDBStr(Constants.Sales.Registry.DeliveryNoteWithDependenciesRestrictionsSetting.Value) & "=0 AND " & prefix & "Document_Edit_Status_Dimension_ID=" & Constants.Sales.Dimensions.EditStatusInProcess.Id & " AND " & prefix & "Document_BOID IN (" & Constants.Sales.Objects.Order.Id & ", " & Constants.Sales.Objects.Quote.Id & ")" _
                & " THEN " & Constants.Sales.Dimensions.EditStatusInProcess.Id _
                & " ELSE " & DocumentEditStatus.ID.Released _
                & " END" _
                & " WHERE " & prefix & "Document_Edit_Status_Dimension_ID IN (" & DocumentEditStatus.ID.Editing & "," & DocumentEditStatus.ID.Released & "," & DocumentEditStatus.ID.Closed & ")" _
                & " AND " & prefix & "Document_Status_Dimension_ID IN (" & documentStatus & ")" _
                & " AND " & prefix & "Document_ID=" & docID)


            dbs.Portal.PostServerEvent(dbs, ServerEventEnum.UpdateEvent, docID, "", Long.MaxValue, Long.MaxValue)
        End Sub

#End Region

        ''' <summary>
        ''' Read-only bundle of the inputs for the product information query: the variant ID, the
        ''' account, company and site for the joins, and the language numbers for the text columns.
        ''' </summary>
        Protected Class ProductInformationRequestParameters
            Public Sub New(ProductVariantId As Long, AccountId As Long, CompanyId As Long, CompanySiteId As Long, Languages() As Integer)
                Me.ProductVariantId = ProductVariantId
                Me.AccountId = AccountId
                Me.CompanyId = CompanyId
                Me.CompanySiteId = CompanySiteId
                Me.Languages = Languages
            End Sub

            Public ReadOnly ProductVariantId As Long
            Public ReadOnly AccountId As Long
            Public ReadOnly CompanyId As Long
            Public ReadOnly CompanySiteId As Long
            Public ReadOnly Languages As Integer()
        End Class
    End Class
End Namespace
