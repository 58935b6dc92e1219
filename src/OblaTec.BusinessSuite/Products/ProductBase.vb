' Drives the form behaviour of product and product-variant records from one business item class.
' OnCreate decides which kind of record it holds by checking for Product_ID and ProductVariant_ID,
' and that choice steers menus, layout, validation and grid handling. OnControlEvent sends grid
' events by control name to handlers. The variant and general-info grids get dynamic attribute
' columns in two phases: a RefreshingData handler loads the table, then a DataRefreshed handler
' rebuilds the columns under a guard flag. Server events only set refresh flags, which
' OnServerEventUpdateComplete consumes later. Callable actions assign standard warehouses in
' batches, turn off warehouse management, copy variants and migrate prices, and the save hooks
' enforce unique codes and block turning off warehouse management while stock or open documents
' remain.
Imports System.ComponentModel
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports Nortavex.Business
Imports Nortavex.Business.Products
Imports Nortavex.BW2Client.Extensions
Imports Nortavex.ObjectModel

Namespace Products
''' <summary>
''' One class serves product records, variant records and records carrying both ID properties. The
''' flags set in OnCreate are independent, so code guarded by IsProduct and code guarded by
''' IsVariant can both run for the same item.
''' </summary>
Public Class ProductBase
    Inherits OblaTec.BusinessSuite.BusinessSuiteBase

#Region "Variablen"

    ''' <summary>
    ''' True when the loaded item exposes a ProductVariant_ID property. It is set once in OnCreate
    ''' and gates variant-only layout, read-only and refresh logic.
    ''' </summary>
    Private m_IsVariant As Boolean = False
    ''' <summary>
    ''' True when the loaded item exposes a Product_ID property. It is set once in OnCreate and
    ''' gates the attribute configuration menus and the product-level grid refresh flags.
    ''' </summary>
    Private m_IsProduct As Boolean = False
    ''' <summary>
    ''' Set when an attribute value item is created from TGTypeRelatedProperties. It is reset by the
    ''' next RefreshingData of that grid, which then cleans the attribute values exactly once before
    ''' translating them.
    ''' </summary>
    Private m_Created As Boolean = False
    ''' <summary>
    ''' Set by the server-event handlers when the variant's attribute grid is out of date. It is
    ''' cleared and acted upon only in OnServerEventUpdateComplete, so many events in one batch lead
    ''' to a single refresh.
    ''' </summary>
    Private m_AttribValsNeedsRefresh As Boolean = False
    Private m_OnUpdatingQuantities As Boolean = False
#End Region

#Region "Properties"
    <Description("Truely, if terpProducts - data are processed")>
    Public ReadOnly Property IsProduct As Boolean
        Get
            ' Stays False until OnCreate has run, so any code reading it earlier treats the item
            ' as neither product nor variant.
            Return m_IsProduct
        End Get
    End Property
    <Description("Truely, if terpProductsVariants - data are processed")>
    Public ReadOnly Property IsVariant As Boolean
        Get
            Return m_IsVariant
        End Get
    End Property

#End Region

#Region "Event-Behandlung"

    <Description("Legt das differenzierte Verhalten für Produkt, Produktvarianten und der Kombination daraus fest.")>
    Protected Overrides Sub OnCreate()
        ' The kind flags are set before MyBase.OnCreate, so any override of this class that base
        ' creation reaches already sees the correct kind.
        m_IsProduct = Properties.Exists("Product_ID")
        m_IsVariant = Properties.Exists("ProductVariant_ID")
        MyBase.OnCreate()

        If IsProduct Then
            ' The menu keys registered here are placed into grid toolbars in OnLayout and handled
            ' in OnMenuItemClick. Those calls look them up through Menus(key), so the keys must
            ' stay in step.
            Menus.Add("ConfigureGenProductInfoAttributes", "ConfigureGenProductInfoAttributes", "properties_blue", "TTTConfigureGenProductInfoAttributes")
            Menus.Add("ConfigureProductVariantsAttributes", "ConfigureProductVariantsAttributes", "properties_blue", "TTTConfigureProductVariantsAttributes")
        End If

        ' ID is a numeric key used as a Boolean, so this branch runs for any nonzero ID, that is
        ' an already saved record. An existing record gets its unit and price dimensions locked,
        ' while a new one receives default values instead.
        If ID Then
            If Properties.Exists("Product_Unit_ID") Then
                Properties("Product_Unit_ID").ReadOnly = True
            End If

            If Properties.Exists("ProductVariantPrize_SalesPrizeDimension") Then
                Properties("ProductVariantPrize_SalesPrizeDimension").ReadOnly = True
            End If

            If Properties.Exists("ProductVariantPrize_PurchasePrizeDimension") Then
                Properties("ProductVariantPrize_PurchasePrizeDimension").ReadOnly = True
            End If
        Else
            If Properties.Exists("ProductVariantPrize_SalesPrizeDimension") Then
                ' A new record starts with price dimension 1 on both the sales and the purchase
                ' side, and with the base currency of CurrencyCalculatorFactory for both
                ' currencies. Each assignment is skipped when the property is not part of the
                ' loaded object.
                Properties("ProductVariantPrize_SalesPrizeDimension").Value = 1
            End If
            If Properties.Exists("ProductVariantPrize_PurchasePrizeDimension") Then
                Properties("ProductVariantPrize_PurchasePrizeDimension").Value = 1
            End If
            If Properties.Exists("ProductVariantPrize_Sales_Currency_ID") Then
                Properties("ProductVariantPrize_Sales_Currency_ID").Value = CurrencyCalculatorFactory.Instance.BaseCurrency.Id
            End If
            If Properties.Exists("ProductVariantPrize_Purchase_Currency_ID") Then
                Properties("ProductVariantPrize_Purchase_Currency_ID").Value = CurrencyCalculatorFactory.Instance.BaseCurrency.Id
            End If

        End If

        ' Both menus are added to every item, whatever its kind. AssignDocumentLinkRole is
        ' inserted into the documents grid popup by OnControlEvent and runs through
        ' OnMenuItemClick.
        Menus.Add("SaveAndNew", "SaveAndNew", "GenSaveNew", "TTTSaveAndNew")
        Menus.Add("AssignDocumentLinkRole", "AssignDocumentLinkRole", "actioninfo", "")

        If m_IsVariant Then
            ' Runtime property to store the total in order to support e.g. Reporting Scripts (Dynamic Elements).
            Properties.Add("Runtime_ProductVariantCalculatedPrice_Subtotal", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
            ' These runtime decimal properties start at 0 and are added only for variants, after
            ' base creation, so they exist before OnLayout calls
            ' ProductsSalesPriceCalculator.RecalculatePrice.
            Properties.Add("Runtime_ProductVariantCalculatedPrice_TotalCosts", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("Runtime_ProductVariantCalculatedPrice_Price", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        End If


    End Sub

    Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
        ' The base validation runs first, and the checks below run only if it did not set Cancel.
        MyBase.OnBeforeSave(Cancel)

        If Cancel = False Then
            If Properties.Exists("Product_Code") AndAlso Properties.Item("Product_Code").HasChanged Then
                ' The record's own ID is excluded from the lookup, so re-saving an unchanged code
                ' passes. A new record with ID 0 is compared against every product. Any matching
                ' row aborts the save with the ProductCodeNotUnique key.
                If Portal.GetTable($"SELECT Product_ID FROM terpProducts WHERE Product_ID <> {ID} AND Product_Code = {CDBStr(Properties.Item("Product_Code").ValueAsString)}").RowCount > 0 Then
                    Throw New BW2CancelledException("ProductCodeNotUnique")
                End If
            End If

            Try
                ' The null-conditional call skips the assertion when no validation object is
                ' returned. Any exception the assertion raises is turned into a cancellation that
                ' carries the same message.
                GetCompanySecurityValidation()?.Assert()
            Catch ex As Exception
                Throw New BW2CancelledException(ex.Message)
            End Try

        End If
    End Sub

    Protected Overrides Sub OnFillToolBar()
        MyBase.OnFillToolBar()
        ' The Save-and-new button is added after the base toolbar is filled, so it appears after
        ' the standard buttons.
        AddSaveNewButtonToToolbar()
    End Sub

    Protected Overrides Sub OnDispose()
        ' On Error Resume Next lets an error in base disposal pass, so the two grid references are
        ' still cleared. Setting a WithEvents field to Nothing also detaches its DataRefreshed
        ' handlers.
        On Error Resume Next
        MyBase.OnDispose()
        m_TGProducts = Nothing
        m_TGGenProductInfos = Nothing
    End Sub

    Protected Overrides Sub OnControlEvent(sender As OblaTec.BW2Browser.Forms.Control, e As OblaTec.BW2Browser.Forms.ControlEventArg)

        ' The base handler always runs first. The Select then adds behaviour only for the grid
        ' names listed, and events from other controls get nothing beyond the base handling.
        MyBase.OnControlEvent(sender, e)

        Select Case sender.Name
            Case "TGRelatedVariants"
                HandleProductVariants(sender, e)
            Case "TGVariants"
                ' A drop in TGVariants refreshes TGRelatedVariants, and HandleProductVariants does
                ' the reverse for drops on TGRelatedVariants, so both views of the same variants
                ' stay in step.
                If TypeOf e Is Controls.TreeGrid.DragDropEvent Then
                    CType(Host.Control("TGRelatedVariants"), Controls.TreeGrid).Refresh()
                    Exit Select
                End If
                If e.Name = "MenuItem.NewItem" Then
                    Try
                        e.Handled = True

                        ' An unsaved product is saved first so that ID is nonzero before it is
                        ' written into the new variant's ProductVariant_Product_ID.
                        If ID = 0 Then Save()

                        Dim bi As BW2Browser.BusinessObjects.BusinessItem = CreateItem("1d825345-757b-4da8-8c50-751924548817")
                        bi.Properties("ProductVariant_Product_ID").Value = ID
                        ' The new sort order is the current maximum plus one. For example, a
                        ' maximum of 4 gives the new variant the value 5.
                        Dim SortOrder As Double = CDbl(GetSQLValue("SELECT Max(ProductVariant_SortOrder) FROM terpProductsVariants WHERE ProductVariant_ID = " & ID))
                        bi.Properties("ProductVariant_SortOrder").Value = SortOrder + 1
                        bi.Show()

                    Catch ex As OblaTec.BW2Browser.BusinessObjects.BW2DataException When Not Silent
                        e.Handled = True
                        OnDataException(ex, False)
                    Catch ex As BW2Global.BW2Exception ' Could be thrown by product variants - Create
                        e.Handled = True
                        MsgBox(ex.Message, "Exception")
                    Catch
                        e.Handled = True
                        Throw
                    End Try
                End If
            Case "TGCriterias"
                HandleCriterias(sender, e)
            Case "TGRelatedGenProductInfo"
                HandleGenProductInfo(sender, e)
            Case "TGTypeRelatedProperties" ' Archivelement oder Produkt
                If e.Name = "MenuItem.OpenItem" Then
                    Dim tab As Table = CType(sender, OblaTec.BW2Browser.Controls.TreeGrid).InnerTable
                    Dim attributeguid As Long = CLng(tab.GetValue("Attribute_ID"))


                    ' A row whose AttributeValue_ID is 0 has no stored value yet, so opening it
                    ' creates a new attribute value item instead. Rows that already have a value
                    ' are not marked handled and are opened by the grid's default action.
                    If (CLng(tab.GetValue("AttributeValue_ID")) = 0) Then
                        e.Handled = True
                        Dim bi As OblaTec.BW2Browser.BusinessObjects.BusinessItem = CreateItem("99fc0115-6c27-4814-aa85-a6a510da0922")
                        ' Recorded so that the next RefreshingData of this grid calls
                        ' CleanAttributeValues before it translates the values.
                        m_Created = True

                        bi.Properties("AttributeValue_Attribute_ID").Value = attributeguid
                        bi.Properties("AttributeValue_Item_ID").Value = ID   'nur der ersetzte Itemlink fehlt noch
                        bi.Properties("AttributeValue_ItemAttribute_ID").Value = tab.GetValue("ItemAttribute_ID")
                        ' The created item is cast to Attributes.AttributeValue and initialised
                        ' with the row's caption, data type and BO ID taken from the grid table.
                        ' An item of another type would fail the cast.
                        CType(bi, Attributes.AttributeValue).Init(CStr(tab.GetValue("CurrentCaption")), CType(tab.GetValue("Attribute_Datatype"), OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum), CType(tab.GetValue("Attribute_BO_ID"), Long))
                        bi.Show()
                    End If
                ElseIf TypeOf e Is Controls.TreeGrid.QueryMenuItemEnabled Then
                    Dim emie As Controls.TreeGrid.QueryMenuItemEnabled = CType(e, Controls.TreeGrid.QueryMenuItemEnabled)
                    ' Opening attribute rows is disabled while the record has not been saved,
                    ' because the new value would need this item's ID.
                    If ID = 0 AndAlso emie.Key = "OpenItem" Then
                        emie.Handled = True
                        emie.Return = False
                    End If
                ElseIf TypeOf e Is Controls.TreeGrid.RefreshingData Then
                    Dim CRD As Controls.TreeGrid.RefreshingData = CType(e, Controls.TreeGrid.RefreshingData)
                    ' Marking the event handled here lets this handler post-process the table the
                    ' grid has loaded: optional cleaning, then translation, then sorting.
                    CRD.Handled = True
                    If m_Created Then
                        m_Created = False
                        BusinessSuite.Attributes.AttributeManager.CleanAttributeValues(CRD.Table)
                    End If
                    BusinessSuite.Attributes.AttributeManager.TranslateAttributeValues(CRD.Table, Portal)
                    Dim sortColumnIndex As Integer = CRD.Table.Columns.Column("ItemAttribute_SortOrder").Index
                    ' The sort index is added only when none exists for that column, so repeated
                    ' refreshes do not stack duplicate indexes before Sort is applied.
                    If Not CRD.Table.SortIndexes.Exists(sortColumnIndex) Then
                        CRD.Table.SortIndexes.Add("ItemAttribute_SortOrder", False)
                    End If
                    CRD.Table.SortIndexes.Sort()
                End If
            Case "TGItemSecuritySettings"
                If e.Name = "MenuItem.DeleteItem" Then
                    If CBool(Properties("Product_ItemSecurityActive").Value) Then
                        ' While item security is active, deleting is blocked once fewer than two
                        ' rows remain. For example, with one row RowCount is 1, so that last
                        ' assignment cannot be removed. OnPropertyValidate enforces the matching
                        ' rule when security is switched on.
                        If CType(sender, Controls.TreeGrid).InnerTable.RowCount < 2 Then
                            ' Verwaltung aktiv, dennoch keine Zugriffsberechtigungen mehr vorhanden
                            e.Handled = True
                            MsgBox("SecuritySettingActiveWithoutAssignments", "Prime")
                        End If
                    End If
                End If
            Case "TGShopRelations" ' Verkaufskanäle
                If e.Name = "MenuItem.NewItem" Then
                    ' Pending changes are saved first so that ID refers to the stored variant used
                    ' in the count query below.
                    If NeedsSave Then Save()

                    Dim IDs As Long = 0
                    Dim CIDs As Long = 0
                    ' The user's company and company site come from the portal cache. When the
                    ' user's entry is not cached, both stay 0, and the query then looks for a
                    ' warehouse row with company 0 and site 0.
                    If Portal.Cache.CacheExists(Portal.User.ID) Then
                        IDs = Portal.Cache.GetItemID(Portal.User.ID, "[{Personnel_Company_ID}]")
                        CIDs = Portal.Cache.GetItemID(Portal.User.ID, "[{Personnel_CompanySite_ID}]")
                    End If
                    Dim sql = $"SELECT COUNT(*) 
FROM twofProductsVariantsWarehouses
WHERE ProductVariantWarehouse_ProductVariant_ID = {ID}
AND ProductVariantWarehouse_Company_ID = {IDs}
AND ProductVariantWarehouse_CompanySite_ID = {CIDs}"


                    ' A warehouse-managed variant needs a standard warehouse row for the user's
                    ' company and site before a sales channel can be added. Otherwise the event is
                    ' marked handled and a BW2Exception with that key is raised.
                    If Properties("ProductVariant_WarehouseManaged").ValueAsBoolean AndAlso CInt(Portal.GetSQLValue(sql)) = 0 Then
                        e.Handled = True
                        Throw New BW2Global.BW2Exception("ProductVariantDefaultWarehouseForEShopConnector")
                    End If

                End If
            Case "TGDefaultWarehouses"
                If e.Name = "MenuItem.DeleteItem" Then

                    ' The delete is refused, with a message and without deleting, while any shop
                    ' relation exists for this variant.
                    If CInt(Portal.GetSQLValue("SELECT COUNT(*) FROM terpProductsVariantsShops WHERE ProductVariantShop_ProductVariant_ID = " & ID)) > 0 Then
                        ' Standartlager kann nicht gelöscht werden, solange eine Verbidung zu einem Shop besteht
                        MsgBox("ProductVariantDefaultWarehouseForEShopConnector", "Prime")
                        e.Handled = True
                    End If
                End If

            Case "TGProductDocuments"
                If TypeOf e Is Controls.TreeGrid.OnShowPopupMenu Then
                    Dim grid As Controls.TreeGrid = CType(sender, Controls.TreeGrid)
                    Dim coa = CType(e, Controls.TreeGrid.OnShowPopupMenu)

                    ' The role menu is offered only when the popup belongs to an existing row
                    ' index inside the table, not to empty grid space.
                    If coa.RowIndex > -1 AndAlso coa.RowIndex < grid.InnerTable.RowCount Then
                        coa.MenuBar.AddAtPosition(Menus("AssignDocumentLinkRole"), 1)
                    End If

                End If

        End Select
    End Sub

    ''' <summary>
    ''' Adds bulk edit actions to the shared propertychange menu, based on the property infos of the
    ''' business object rather than on a loaded item. The product block and the variant block are
    ''' independent and both run when both ID keys exist.
    ''' </summary>
    Public Overloads Shared Sub OnAddActionsMenu(sharedactions As BW2Browser.BusinessObjects.SharedActions, ItemID As Long, boi As Infos.BusinessObjectInfo)
        Dim mi As OblaTec.BW2Browser.Tools.MenuItem

        ' schnellzugriff auf merkmale
        If sharedactions.MenuItem.KeyExists("propertychange") Then
            If boi.PropertyInfos.KeyExists("Product_ID") Then
                Dim misp = sharedactions.MenuItem.Item("propertychange")
                ' Objects that also carry ProductVariantPrize_ID additionally get sales and
                ' purchase financial account and tax code actions. Without it, only the
                ' product-level fields are offered.
                If boi.PropertyInfos.KeyExists("ProductVariantPrize_ID") Then
                    Dim propertychangeactions As Tools.PropertyChangeActionInfo() = {
                        New Tools.PropertyChangeActionInfo("Product_Class_Dimension_ID", Tools.PropertyChangeActionInfo.ExpansionMode.None),
                        New Tools.PropertyChangeActionInfo("Product_Group_Dimension_ID", Tools.PropertyChangeActionInfo.ExpansionMode.None),
                        New Tools.PropertyChangeActionInfo("Product_Category_Dimension_ID", Tools.PropertyChangeActionInfo.ExpansionMode.None),
                        New Tools.PropertyChangeActionInfo(), ' Welche Variantendaten sollen geändert werden können?
                        New Tools.PropertyChangeActionInfo("ProductVariantPrize_Sales_FinancialAccount_ID", Tools.PropertyChangeActionInfo.ExpansionMode.None),
                        New Tools.PropertyChangeActionInfo("ProductVariantPrize_Sales_Taxcode_ID", Tools.PropertyChangeActionInfo.ExpansionMode.None),
                        New Tools.PropertyChangeActionInfo(), ' Welche Variantendaten sollen geändert werden können?
                        New Tools.PropertyChangeActionInfo("ProductVariantPrize_Purchase_FinancialAccount_ID", Tools.PropertyChangeActionInfo.ExpansionMode.None),
                        New Tools.PropertyChangeActionInfo("ProductVariantPrize_Purchase_Taxcode_ID", Tools.PropertyChangeActionInfo.ExpansionMode.None),
                        New Tools.PropertyChangeActionInfo(), ' Welche Variantendaten sollen geändert werden können?
                        New Tools.PropertyChangeActionInfo("Product_AllowCases", Tools.PropertyChangeActionInfo.ExpansionMode.None),
                        New Tools.PropertyChangeActionInfo(), ' Welche Variantendaten sollen geändert werden können?
                        New Tools.PropertyChangeActionInfo("Product_Priority_Dimension_ID", Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache),
                        New Tools.PropertyChangeActionInfo("Product_Flag_Dimension_ID", Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache)
                                                          }
                    ' ItemID and boi are passed through unchanged, so the actions are built for
                    ' the item the shared menu belongs to.
                    sharedactions.AddPropertyChangeActions(misp, ItemID, boi, propertychangeactions)
                Else
                    Dim propertychangeactions As Tools.PropertyChangeActionInfo() = {
                        New Tools.PropertyChangeActionInfo("Product_Class_Dimension_ID", Tools.PropertyChangeActionInfo.ExpansionMode.None),
                        New Tools.PropertyChangeActionInfo("Product_Group_Dimension_ID", Tools.PropertyChangeActionInfo.ExpansionMode.None),
                        New Tools.PropertyChangeActionInfo("Product_Category_Dimension_ID", Tools.PropertyChangeActionInfo.ExpansionMode.None),
                        New Tools.PropertyChangeActionInfo(), ' Welche Variantendaten sollen geändert werden können?
                        New Tools.PropertyChangeActionInfo("Product_AllowCases", Tools.PropertyChangeActionInfo.ExpansionMode.None),
                        New Tools.PropertyChangeActionInfo(), ' Welche Variantendaten sollen geändert werden können?
                        New Tools.PropertyChangeActionInfo("Product_Priority_Dimension_ID", Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache),
                        New Tools.PropertyChangeActionInfo("Product_Flag_Dimension_ID", Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache)
                                                          }
                    sharedactions.AddPropertyChangeActions(misp, ItemID, boi, propertychangeactions)
                End If
            End If

            If boi.PropertyInfos.KeyExists("ProductVariant_ID") Then
                Dim misp = sharedactions.MenuItem.Item("propertychange")
                ' As in the product block, the prize-related account and tax code actions are
                ' offered only when ProductVariantPrize_ID is part of the object.
                If boi.PropertyInfos.KeyExists("ProductVariantPrize_ID") Then
                    Dim propertychangeactions As Tools.PropertyChangeActionInfo() = {
                        New Tools.PropertyChangeActionInfo("ProductVariant_Purchase_Personnel_ID", Tools.PropertyChangeActionInfo.ExpansionMode.None),
                        New Tools.PropertyChangeActionInfo("ProductVariant_Sales_Personnel_ID", Tools.PropertyChangeActionInfo.ExpansionMode.None),
                        New Tools.PropertyChangeActionInfo(), ' Welche Variantendaten sollen geändert werden können?
                        New Tools.PropertyChangeActionInfo("ProductVariant_Priority_Dimension_ID", Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache),
                        New Tools.PropertyChangeActionInfo("ProductVariant_Flag_Dimension_ID", Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache),
                        New Tools.PropertyChangeActionInfo(), ' Welche Variantendaten sollen geändert werden können?
                        New Tools.PropertyChangeActionInfo("ProductVariantPrize_Sales_FinancialAccount_ID", Tools.PropertyChangeActionInfo.ExpansionMode.None),
                        New Tools.PropertyChangeActionInfo("ProductVariantPrize_Sales_Taxcode_ID", Tools.PropertyChangeActionInfo.ExpansionMode.None),
                        New Tools.PropertyChangeActionInfo(), ' Welche Variantendaten sollen geändert werden können?
                        New Tools.PropertyChangeActionInfo("ProductVariantPrize_Purchase_FinancialAccount_ID", Tools.PropertyChangeActionInfo.ExpansionMode.None),
                        New Tools.PropertyChangeActionInfo("ProductVariantPrize_Purchase_Taxcode_ID", Tools.PropertyChangeActionInfo.ExpansionMode.None)
                                                          }
                    sharedactions.AddPropertyChangeActions(misp, ItemID, boi, propertychangeactions)
                Else
                    Dim propertychangeactions As Tools.PropertyChangeActionInfo() = {
                        New Tools.PropertyChangeActionInfo("ProductVariant_Purchase_Personnel_ID", Tools.PropertyChangeActionInfo.ExpansionMode.None),
                        New Tools.PropertyChangeActionInfo("ProductVariant_Sales_Personnel_ID", Tools.PropertyChangeActionInfo.ExpansionMode.None),
                        New Tools.PropertyChangeActionInfo(), ' Welche Variantendaten sollen geändert werden können?
                        New Tools.PropertyChangeActionInfo("ProductVariant_Priority_Dimension_ID", Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache),
                        New Tools.PropertyChangeActionInfo("ProductVariant_Flag_Dimension_ID", Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache)
                                                          }
                    sharedactions.AddPropertyChangeActions(misp, ItemID, boi, propertychangeactions)
                End If
            End If
        End If

        mi = sharedactions.MenuItem.FindMenuItem("ItemSecuritySettings")
        ' The item security menu is removed for users who have neither that role nor admin rights.
        ' Setting mi to Nothing also skips the relation actions below.
        If mi IsNot Nothing AndAlso boi.Portal.User.IsInRole("819a0c28-d301-4ba4-a4cd-eb82ff23618a") = False AndAlso boi.Portal.User.IsAdmin = False Then
            mi.Enabled = False
            mi.Remove()
            mi = Nothing
        End If

        If mi IsNot Nothing Then
            ' Themenwelten verfügbar machen
            Dim smi = mi
            ' The members of the business object group are read through the portal configuration
            ' of boi, which must therefore be a StreamBasedInfo.
            Dim memberInfos = CType(boi, Infos.StreamBasedInfo).Portal.ConfigurationInfo.BusinessObjectGroupInfos("9d300de9-c7ac-466d-bcea-9c47c6ddcd4f").Members
            ' The codes array is sized from the upper bound, so it has one slot for each member
            ' and runs parallel to memberInfos.
            Dim codes(memberInfos.GetUpperBound(0)) As String
            For i = 0 To codes.GetUpperBound(0)
                codes(i) = memberInfos(i).Code
            Next i
            ' Array.Sort with a key array reorders memberInfos by their codes. For example, codes
            ' B and A bring the member coded A to the front, so the relation actions are added in
            ' code order.
            System.Array.Sort(codes, memberInfos)
            For Each info In memberInfos
                AddSharedItemRelationAction(sharedactions, smi, ItemID, boi, info.PropertyInfos("ItemSecuritySetting_Related_Item_ID").BrowseGUID, info.GUID, Nothing)
            Next info
        End If
    End Sub

    Public Overloads Shared Sub OnSharedActionInvoke(ItemID As Long, boi As Infos.BusinessObjectInfo, ActionMenuItem As BW2Browser.BusinessObjects.SharedActions.ActionMenuItem)
        ' Only item-relation keys under the item security settings branch are handled here; the
        ' key prefix and the path test ignore case. Every other action goes to
        ' Tools.ReflectionInfo.InvokeBaseClass.
        If ActionMenuItem.Key.StartsWith("itemrelation:", StringComparison.InvariantCultureIgnoreCase) AndAlso ActionMenuItem.FullKey.IndexOf(".itemsecuritysettings.", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            ' ItemSecuritySettings
            BusinessSuiteBase.ItemRelationActionInvoked(ItemID, boi, ActionMenuItem)
        Else
            Tools.ReflectionInfo.InvokeBaseClass()
        End If
    End Sub

    Public Overrides Sub AddRelationToDBScipt(dbs As Database.DBScript, firstRelationPropertyName As String, secondRelationPropertyName As String,
                                              relationItemGuid As String, tagIds() As Long, propertiesWithValues As Dictionary(Of String, Object))
        MyBase.AddRelationToDBScipt(dbs, firstRelationPropertyName, secondRelationPropertyName, relationItemGuid, tagIds, propertiesWithValues)
        ' Adding any relation through this script also switches Product_ItemSecurityActive on, so
        ' the property must exist on the item.
        Properties("Product_ItemSecurityActive").Value = True
    End Sub

    Protected Overrides Sub OnMenuItemClick(Key As String, button As System.Windows.Forms.MouseButtons)
        ' The base handler runs first. The keys below are the menus this class registered in
        ' OnCreate.
        MyBase.OnMenuItemClick(Key, button)

        Select Case Key
            Case "ConfigureGenProductInfoAttributes"
                CreateItem("705ce8e6-010f-477c-b0c5-c481419d9f72").ShowDialog()
            Case "ConfigureProductVariantsAttributes"
                CreateItem("44cacd08-bdb6-4bad-bf33-20fa374497a4").ShowDialog()
            Case "AssignDocumentLinkRole"
                ' The documents grid is looked up by name, and SetDocumentLinkRole acts on it.
                Dim treeGrid As Controls.TreeGrid = Host.Control("TGProductDocuments")
                SetDocumentLinkRole(treeGrid)
        End Select

    End Sub

    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()

        ' For products, each configuration menu is placed in a new toolbar cell of its grid. A
        ' missing grid is skipped, and other errors are logged without interrupting the layout.
        If IsProduct Then
            Try
                Dim tg As BW2Browser.Controls.TreeGrid = Host.Control("TGRelatedGenProductInfo")
                If tg IsNot Nothing Then
                    Dim pos As Integer = tg.ToolBar.AddCell(True)
                    tg.ToolBar.Add(Menus("ConfigureGenProductInfoAttributes"), True, pos)
                End If

                tg = Host.Control("TGRelatedVariants")
                If tg IsNot Nothing Then
                    Dim pos As Integer = tg.ToolBar.AddCell(True)
                    tg.ToolBar.Add(Menus("ConfigureProductVariantsAttributes"), True, pos)
                End If

            Catch ex As Exception
                Portal.Trace.Log(ex, Me)
            End Try
        End If

        If IsVariant Then
            Try
                Dim control = Properties("ProductVariant_CatalogVersionDate").FindControl
                If control IsNot Nothing Then
                    ' When the registry flag is true, the catalog version date control is hidden;
                    ' when it is false, the control is shown.
                    Dim setting = Portal.RegistryEntryBoolean("6cb5a188-e1b2-42ac-a47c-434c7db65c72")
                    control.Visible = Not setting
                End If
            Catch ex As Exception
                Portal.Trace.Log(ex, Me)
            End Try

            ' Page visibility, required currencies and the calculated price are set up from the
            ' loaded values on every layout. OnPropertyChanged repeats the same steps when the
            ' driving fields change.
            SetPages()
            SetRequiredProperties()
            ProductsSalesPriceCalculator.RecalculatePrice(Me)
        End If

    End Sub

    Protected Overrides Sub SetReadOnly()
        MyBase.SetReadOnly()
        If IsVariant Then
            ' The warehouse-managed checkbox is locked exactly while it is True, so the user
            ' cannot clear it directly. It is cleared through DeactivateWarehouse, which sets it
            ' in code and then calls SetReadOnly again.
            Me.Properties("ProductVariant_WarehouseManaged").ReadOnly = Me.Properties("ProductVariant_WarehouseManaged").ValueAsBoolean
        End If
    End Sub

    ''' <summary>
    ''' Shows or hides the variant's condition pages from its sales, purchase and warehouse flags.
    ''' It does nothing without a host, skips pages that are not present, and logs errors instead of
    ''' throwing.
    ''' </summary>
    Private Sub SetPages()
        Try
            If Host IsNot Nothing Then

                If Host.Page("ContainerAdditionalInfos", "PageSalesConditions") IsNot Nothing Then
                    Host.Page("ContainerAdditionalInfos", "PageSalesConditions").Visible = CBool(Properties("ProductVariant_PartSales").Value)
                End If

                If Host.Page("ContainerAdditionalInfos", "PagePurchaseConditions") IsNot Nothing Then
                    Host.Page("ContainerAdditionalInfos", "PagePurchaseConditions").Visible = CBool(Properties("ProductVariant_PartPurchase").Value)
                End If

                If Host.Page("ContainerAdditionalInfos", "PageWarehouse") IsNot Nothing Then
                    Host.Page("ContainerAdditionalInfos", "PageWarehouse").Visible = CBool(Properties("ProductVariant_WarehouseManaged").Value)
                End If

                If Host.Page("ContainerAdditionalInfos", "PagePriceCalculations") IsNot Nothing Then
                    ' The price calculation page needs both parts. For example, PartSales True
                    ' with PartPurchase False shows the sales page but hides both the purchase
                    ' page and the price calculation page.
                    Host.Page("ContainerAdditionalInfos", "PagePriceCalculations").Visible = CBool(Properties("ProductVariant_PartSales").Value) AndAlso CBool(Properties("ProductVariant_PartPurchase").Value)
                End If

            End If

        Catch ex As Exception
            Portal.Trace.Log(ex, Me)
        End Try

    End Sub

    ''' <summary>
    ''' Applies the same required-currency rule that OnPropertyChanged applies, but without clearing
    ''' any values, so laying out an existing record keeps its data.
    ''' </summary>
    Private Sub SetRequiredProperties()
        If CBool(Properties("ProductVariant_PartSales").Value) Then
            Properties("ProductVariantPrize_Sales_Currency_ID").RequiresValue = True
        Else
            Properties("ProductVariantPrize_Sales_Currency_ID").RequiresValue = False
        End If

        If CBool(Properties("ProductVariant_PartPurchase").Value) Then
            Properties("ProductVariantPrize_Purchase_Currency_ID").RequiresValue = True
        Else
            Properties("ProductVariantPrize_Purchase_Currency_ID").RequiresValue = False
        End If
    End Sub

    Protected Overrides Sub OnPropertyChanged(sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, OldValue As Object)
        MyBase.OnPropertyChanged(sender, OldValue)

        Select Case sender.Name
            Case "ProductVariant_WarehouseManaged"
                SetReadOnly()
            Case "ProductVariant_WarehousePlace_ID"
            ' Switching any of these flags on also turns on ProductVariant_WarehouseManaged, which
            ' imports depend on. Switching them off leaves warehouse management unchanged.
            Case "ProductVariant_WarehousePlaceManaged",
                    "ProductVariant_RequireChargeNumbers",
                    "ProductVariant_RequireSerialNumbers",
                    "ProductVariant_RequiresIncomingControl",
                    "ProductVariant_RequiresDisposition"
                ' Anhängigkeiten, Excel-Import setzt automatisch ProductVariant_WarehouseManaged
                If CBool(sender.Value) Then
                    Properties("ProductVariant_WarehouseManaged").Value = 1
                End If
        End Select

        If sender.Name = "ProductVariant_PartSales" Then
            ' Turning sales on only makes the sales currency required. Turning it off also clears
            ' the currency, minimum quantity, quantity factor and responsible person, and these
            ' values are not restored when it is turned on again.
            If CBool(sender.Value) Then
                Properties("ProductVariantPrize_Sales_Currency_ID").RequiresValue = True
            Else
                Properties("ProductVariantPrize_Sales_Currency_ID").RequiresValue = False
                Properties("ProductVariantPrize_Sales_Currency_ID").Value = Nothing
                Properties("ProductVariant_SalesQuantityMin").Value = Nothing
                Properties("ProductVariant_SalesQuantityFactor").Value = Nothing
                Properties("ProductVariant_Sales_Personnel_ID").Value = Nothing

            End If
        ElseIf sender.Name = "ProductVariant_PartPurchase" Then
            ' Turning purchase off clears the purchase currency, quantities, responsible person,
            ' procurement time and the disposition flag. Turning it on only restores the required
            ' currency.
            If CBool(sender.Value) Then
                Properties("ProductVariantPrize_Purchase_Currency_ID").RequiresValue = True
            Else
                Properties("ProductVariantPrize_Purchase_Currency_ID").RequiresValue = False
                Properties("ProductVariantPrize_Purchase_Currency_ID").Value = Nothing
                Properties("ProductVariant_PurchaseQuantityMin").Value = Nothing
                Properties("ProductVariant_PurchaseQuantityFactor").Value = Nothing
                Properties("ProductVariant_Purchase_Personnel_ID").Value = Nothing
                Properties("ProductVariant_ProcurementTime").Value = Nothing
                Properties("ProductVariant_RequiresDisposition").Value = Nothing
            End If
        End If

        Select Case sender.Name
            Case "ProductVariant_PartSales", "ProductVariant_PartPurchase",
            "ProductVariant_WarehouseManaged", "ProductVariant_RequiresDisposition"
            ' Seiten sichtbar machen
            SetPages()
        End Select

        If sender.Name.Equals("ProductVariantCalculatedPrice_LogisticsCosts") Then
            ' A positive absolute logistics cost zeroes and locks the percentage field, so only
            ' one of the two is used. For example, 12.50 sets the percentage to 0 as read-only,
            ' while 0 unlocks it again.
            If CDec(sender.Value) > 0 Then
                Properties("ProductVariantCalculatedPrice_LogisticsCostsAsPercent").Value = 0
                Properties("ProductVariantCalculatedPrice_LogisticsCostsAsPercent").ReadOnly = True
            Else
                Properties("ProductVariantCalculatedPrice_LogisticsCostsAsPercent").ReadOnly = False
            End If
        End If

        If sender.Name.Equals("ProductVariantCalculatedPrice_LogisticsCosts") OrElse
           sender.Name.Equals("ProductVariantCalculatedPrice_LogisticsCostsAsPercent") OrElse
           sender.Name.Equals("ProductVariantCalculatedPrice_ProfitFactor") OrElse
           sender.Name.Equals("ProductVariantCalculatedPrice_OverheadFactor") Then
            ' Runs after the percentage may have been zeroed above, so the recalculation sees the
            ' final pair of logistics inputs.
            ProductsSalesPriceCalculator.RecalculatePrice(Me)
        End If

    End Sub

    Protected Overrides Sub OnPropertyValidate(sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
        MyBase.OnPropertyValidate(sender, NewValue, cancel)

        If IsVariant AndAlso cancel = False AndAlso SuppressSubRequests = False Then
            ' The per-product code check is skipped while ProductVariant_Product_ID still holds a
            ' ResolveID instead of a number, and also whenever SuppressSubRequests is set.
            If sender.Name = "ProductVariant_Code" AndAlso Not TypeOf Properties("ProductVariant_Product_ID").Value Is BW2Browser.BusinessObjects.ResolveID Then
                ' Es muss gewährleistet werden, dass der Code pro Produkt nur einmal vorkommt.
                Dim val As Long = CLng(Properties("ProductVariant_Product_ID").Value)
                ' The record's own ID is excluded, so keeping the same code passes. A non-empty
                ' result means another variant of the same product already uses the new code, and
                ' the value is rejected with BW2UniqueConstraintViolation.
                If CStr(GetSQLValue("SELECT ProductVariant_Code FROM terpProductsVariants WHERE ProductVariant_Product_ID=" & val & " AND ProductVariant_ID <> " & ID & " AND ProductVariant_Code = " & CDBStr(CStr(NewValue)))) <> "" Then
                    Throw New BW2Browser.BusinessObjects.BW2InvalidDataException(sender, sender.FindControl, New ArgumentException("BW2UniqueConstraintViolation"), "")
                End If
            End If
        End If

        If cancel = False AndAlso Visible AndAlso sender.Name = "Product_ItemSecurityActive" Then
            ' Switching item security on is cancelled, with a message, while the security grid
            ' shows no assignment rows. Together with the delete guard in OnControlEvent, this
            ' keeps at least one assignment while security is active.
            If CBool(NewValue) AndAlso Host IsNot Nothing AndAlso Host.Control("TGItemSecuritySettings") IsNot Nothing Then
                Dim tg As BW2Browser.Controls.TreeGrid = Host.Control("TGItemSecuritySettings")
                If tg.InnerTable IsNot Nothing AndAlso tg.InnerTable.RowCount = 0 Then
                    cancel = True
                    MsgBox("SecuritySettingActiveWithoutAssignments", "Prime")
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Set standard warehouse to selected products
    ''' </summary>
    <BW2Browser.BusinessObjects.CallableAction(BW2Browser.BusinessObjects.CallableActionMode.SharedAction)>
    Public Shared Sub SetStandardWarehouse(aci As BW2Browser.BusinessObjects.ActionCallerInfo)

        ' The dialog collects company, company site and warehouse. Nothing changes unless it
        ' returns OK.
        Dim bi As OblaTec.BW2Browser.BusinessObjects.BusinessItem = Portal.CurrentInstance.CreateItem("075f4d1b-6fb5-4a0e-8c0d-5d8dc2e74736")

        If bi.ShowDialog() = BusinessSuite.BusinessSuiteBase.BW2DialogResult.OK Then
            Try
                With Portal.CurrentInstance.Application.ProgressBarProvider
                    .ProgressBarVisible = True
                    .ProgressBarText = Portal.CurrentInstance.Translation.GetFieldCurrentCaption("SetStandardWarhouseInfo")
                    .ProgressBarPercent = 0
                End With
                ' The selected IDs come from the action caller's item range. An error from the
                ' conversions or from a batch is shown as a message, and the progress bar is
                ' hidden in Finally in every case.
                ProductBase.SetStandardWarehouseFor100Items(aci.RelatedItemIDRange, CLng(bi.Properties("Runtime_Company_ID").Value), CLng(bi.Properties("Runtime_CompanySite_ID").Value), CLng(bi.Properties("Runtime_Warehouse_ID").Value))
            Catch ex As Exception
                Portal.CurrentInstance.Application.StartItem.MsgBox(ex.Message, "Prime")
            Finally
                Portal.CurrentInstance.Application.ProgressBarProvider.ProgressBarVisible = False
            End Try
        End If
        bi = Nothing
    End Sub

    <BW2Browser.BusinessObjects.CallableAction(BW2Browser.BusinessObjects.CallableActionMode.OpenForWrite)>
    Public Sub DeactivateWarehouse()
        ' Warehouse management cannot be turned off while available or in-control stock positions
        ' exist. The exception is attached to the warehouse-managed property.
        If IsExistAnyActiveWarehousePosition() Then
            Throw New BW2Browser.BusinessObjects.BW2InvalidDataException(Properties("ProductVariant_WarehouseManaged"), Nothing, Nothing, TranslationCacheExtensions.GetTranslationText(Portal.Translation, "HasActiveWarehousePostion"))
        End If

        ' The standard warehouses and demand calculations are first gathered into one delete info.
        ' They are then written into a transactional script and executed together, so either both
        ' sets are removed or neither is.
        Using dbs As Database.DBScript = Portal.CreateTransactionalDBScript()
            Dim deleteInfo As BW2Browser.DeleteInfo = Portal.CreateDeleteInfo(Nothing)
            RemoveAllStandardWarehouses(deleteInfo)
            RemoveAllDemandCalculation(deleteInfo)
            Portal.PerformDeleteInfo(deleteInfo, dbs)
            dbs.Execute()
        End Using

        ' The flags are cleared only after the deletions have executed. SetReadOnly then unlocks
        ' the checkbox, because it is now False. Save runs OnSaveInternal, which adds its
        ' open-document check for this change.
        Properties("ProductVariant_WarehouseManaged").Value = False
        Properties("ProductVariant_WarehousePlaceManaged").Value = False
        Properties("ProductVariant_RequireChargeNumbers").Value = False
        Properties("ProductVariant_RequireSerialNumbers").Value = False
        Properties("ProductVariant_RequiresIncomingControl").Value = False
        Properties("ProductVariant_RequiresDisposition").Value = False
        SetReadOnly()
        Save()
    End Sub

    Private Function IsExistAnyActiveWarehousePosition() As Boolean
        ' The query returns at most one row, holding 1, when the variant has any warehouse
        ' position in one of the two listed status dimensions.
        Return CBool(GetSQLValue($"SELECT TOP 1 1
FROM terpWarehousesPlacesItems
WHERE WarehousePlaceItem_ProductVariant_ID = {ID}
    AND WarehousePlaceItem_Status_Dimension_ID IN ({Nortavex.Business.Constants.Warehouse.Dimensions.WarehouseItemStatusAvailable.Id}, {Nortavex.Business.Constants.Warehouse.Dimensions.WarehouseItemStatusControl.Id})
"))
    End Function

    Private Sub RemoveAllStandardWarehouses(deleteInfo As BW2Browser.DeleteInfo)
        ' The NoCacheUpdate query reads the variant's standard warehouse rows. Each ID is paired
        ' with the standard warehouse object ID, so the delete info knows which business object
        ' every row belongs to.
        Dim rows As IEnumerable(Of ITableRow) = DataTableProviderHelper.GetTableRows(Portal.GetTableNoCacheUpdate($"
SELECT ProductVariantWarehouse_ID
FROM twofProductsVariantsWarehouses
WHERE ProductVariantWarehouse_ProductVariant_ID = {ID}
"))
        Dim uniqueIds As List(Of ItemUniqueId) = rows.Select(Function(row As ITableRow) New ItemUniqueId(row.AsInt64("ProductVariantWarehouse_ID"), Nortavex.Business.Constants.Warehouse.Objects.StandartWarehouse.Id)).ToList()
        RemoveItems(uniqueIds, deleteInfo)
    End Sub

    Private Sub RemoveAllDemandCalculation(deleteInfo As BW2Browser.DeleteInfo)
        ' Reads the variant's disposition rows and pairs each ID with the demand calculation
        ' object ID, as required for queuing the delete.
        Dim rows As IEnumerable(Of ITableRow) = DataTableProviderHelper.GetTableRows(Portal.GetTableNoCacheUpdate($"
Select ProductVariantDisposition_ID
From terpProductsVariantsDispositions
Where ProductVariantDisposition_ProductVariant_ID = {ID}
"))
        Dim uniqueIds As List(Of ItemUniqueId) = rows.Select(Function(row As ITableRow) New ItemUniqueId(row.AsInt64("ProductVariantDisposition_ID"), Nortavex.Business.Constants.Warehouse.Objects.DemandCalculation.Id)).ToList()
        RemoveItems(uniqueIds, deleteInfo)
    End Sub

    Private Sub RemoveItems(itemUniqueIds As List(Of ItemUniqueId), deleteInfo As BW2Browser.DeleteInfo)
        ' Items are only queued in the delete info here. Nothing is removed until
        ' Portal.PerformDeleteInfo writes the queue into a script that is executed.
        For Each uniqueId As ItemUniqueId In itemUniqueIds
            deleteInfo.DeleteItem(uniqueId)
        Next
    End Sub

    ''' <summary>
    ''' Processes the selected variants in batches of up to 100, one query and one transaction per
    ''' batch. For 250 IDs, j takes the values 0, 100 and 200, and the last batch holds
    ''' Math.Min(100, 50) = 50 IDs. An empty ID array runs no batch.
    ''' </summary>
    Private Shared Sub SetStandardWarehouseFor100Items(IDs() As Long, CompanyID As Long, CompanySiteID As Long, WarehouseID As Long)
        Dim cnt As Integer = 0
        Dim doneCount As Integer = 0
        cnt = IDs.GetLength(0)
        For j = 0 To cnt - 1 Step 100
            ' The array bound is size minus one, so tmp holds exactly the IDs copied from position
            ' j onward.
            Dim tmp(Math.Min(100, cnt - j) - 1) As Long
            Array.Copy(IDs, j, tmp, 0, tmp.Length)

            ' Neu anlegen, oder einsetzen
            Dim sql As String = "SELECT ProductVariantWarehouse_ID, ProductVariantWarehouse_ProductVariant_ID"
            sql &= " FROM twofProductsVariantsWarehouses"
            sql &= " WHERE ProductVariantWarehouse_ProductVariant_ID IN (" & BW2Browser.TextConverter.Join(tmp, ",") & ")"
            sql &= " AND ProductVariantWarehouse_Company_ID = " & CompanyID
            sql &= " AND ProductVariantWarehouse_CompanySite_ID = " & CompanySiteID

            ' One query per batch fetches the existing standard warehouse rows for these variants
            ' at the chosen company and site. A variant found here is updated; a variant not found
            ' gets a new row.
            Dim table As OblaTec.BW2Browser.Tools.Table = Portal.CurrentInstance.GetTable(sql)

            Using dbs As OblaTec.BW2Browser.Database.DBScript = Portal.CurrentInstance.CreateDBScript()
                dbs.AddBeginTransaction()
                dbs.AddCommitAllTransactionsOnExecute()

                For Each ii In tmp
                    ' GetRowIndex returns a negative index when the variant has no row for this
                    ' company and site yet.
                    Dim rowindex As Integer = table.GetRowIndex(ii, "ProductVariantWarehouse_ProductVariant_ID")
                    If rowindex < 0 Then
                        ' Standartlager für Produktvariante anlegen
                        Dim pvwbi As OblaTec.BW2Browser.BusinessObjects.BusinessItem = Portal.CurrentInstance.CreateItem(Nortavex.Business.Constants.Warehouse.Objects.StandartWarehouse.Guid)
                        pvwbi.Properties("ProductVariantWarehouse_ProductVariant_ID").Value = ii
                        pvwbi.Properties("ProductVariantWarehouse_Company_ID").Value = CompanyID
                        pvwbi.Properties("ProductVariantWarehouse_CompanySite_ID").Value = CompanySiteID
                        pvwbi.Properties("ProductVariantWarehouse_Warehouse_ID").Value = WarehouseID
                        pvwbi.SaveAndCloseToDBScript(dbs)
                    Else
                        ' Falls das Standartlager schon in der Datenbank hinterlegt ist, ändere dann das Zuordnung
                        Dim pvwbi As OblaTec.BW2Browser.BusinessObjects.BusinessItem = Portal.CurrentInstance.OpenItem(CType(table.GetValue(rowindex, "ProductVariantWarehouse_ID"), Integer))
                        Try
                            pvwbi.Properties("ProductVariantWarehouse_Warehouse_ID").Value = WarehouseID
                            pvwbi.SaveAndCloseToDBScript(dbs)
                        Finally
                            ' If SaveAndCloseToDBScript fails, the opened item would stay open, so
                            ' Finally closes any item that is not closed yet.
                            If pvwbi IsNot Nothing AndAlso Not pvwbi.IsClosed Then
                                pvwbi.Close()
                            End If
                        End Try
                    End If

                    ' Every processed variant is opened through its GUID and saved into the same
                    ' script only when it is not yet warehouse-managed. This keeps
                    ' ProductVariant_WarehouseManaged consistent with the new standard warehouse.
                    Dim pvbi As OblaTec.BW2Browser.BusinessObjects.BusinessItem = Portal.CurrentInstance.OpenItem(Portal.CurrentInstance.GetItemGUIDbyID(ii))
                    Try
                        If CBool(pvbi.Properties("ProductVariant_WarehouseManaged").Value) = False Then
                            pvbi.Properties("ProductVariant_WarehouseManaged").Value = True
                            pvbi.SaveAndCloseToDBScript(dbs)
                        End If
                    Finally
                        If pvbi IsNot Nothing AndAlso Not pvbi.IsClosed Then
                            pvbi.Close()
                        End If
                    End Try
                    doneCount += 1
                    ' Progress is measured against the total across all batches. For example, 125
                    ' done out of 250 shows 50 percent.
                    Portal.CurrentInstance.Application.ProgressBarProvider.ProgressBarPercent = 100 * doneCount / cnt

                Next
                ' Each batch executes its own script, so batches already executed remain stored if
                ' a later batch fails.
                dbs.Execute()
            End Using
        Next

    End Sub

    Protected Overrides Sub OnServerEventItemCreated(ItemID As Long, boi As Infos.BusinessObjectInfo)
        MyBase.OnServerEventItemCreated(ItemID, boi)
        ' Server events only mark grids as stale while the form is visible. The actual refresh
        ' happens once, in OnServerEventUpdateComplete.
        If Visible Then
            If boi.GUID = "959e06f0-d48b-4da1-aeb6-d024d1756f22" Then
                ' When the item is both product and variant, the product branch returns first, so
                ' the variant's attribute flag is not set for this event.
                If IsProduct Then
                    m_ProdVariants_NeedsRefresh = True
                    m_GenProductInfo_NeedsRefresh = True
                    Return
                End If
                If IsVariant Then
                    m_AttribValsNeedsRefresh = True
                    Return
                End If
            ElseIf boi.GUID = "aead1d84-e8ce-41b5-bd91-3c5654471abe" AndAlso IsProduct Then
                m_GenProductInfo_NeedsRefresh = True
            End If
        End If
    End Sub

    Protected Overrides Sub OnServerEventItemUpdated(ItemID As Long, boi As Infos.BusinessObjectInfo)
        MyBase.OnServerEventItemUpdated(ItemID, boi)

        If Visible Then
            ' For variants, updates of items with this BO GUID mark the attribute grid stale. The
            ' product checks below are independent of this one.
            If IsVariant AndAlso boi.GUID = "e40702f6-b281-4f91-8d03-0a8442b61b6f" Then
                m_AttribValsNeedsRefresh = True
            End If
            If IsProduct Then
                If boi.GUID = "959e06f0-d48b-4da1-aeb6-d024d1756f22" Then
                    ' Attributwerte
                    m_GenProductInfo_NeedsRefresh = True
                    m_ProdVariants_NeedsRefresh = True
                    Return
                End If
                If boi.GUID = "1d825345-757b-4da8-8c50-751924548817" Then
                    ' Produktvarianten
                    Dim tg As Controls.TreeGrid = Host.Control("TGRelatedVariants")
                    ' A variant update triggers a refresh only if the variant already appears in
                    ' the grid. A missing grid sets the flag to False.
                    If tg IsNot Nothing Then
                        ' Nur, wenn die Variante bereits in der Tabelle drin ist.
                        m_ProdVariants_NeedsRefresh = tg.InnerTable.GetRowIndex(ItemID, "ProductVariant_ID") >= 0
                    Else
                        m_ProdVariants_NeedsRefresh = False
                    End If
                    Return
                End If
                If boi.GUID = "aead1d84-e8ce-41b5-bd91-3c5654471abe" Then
                    ' Allgemeine Produktinformation geändert
                    m_GenProductInfo_NeedsRefresh = CType(Host.Control("TGRelatedGenProductInfo"), Controls.TreeGrid).InnerTable.GetRowIndex(ItemID, "Additional_ID") >= 0
                    Return
                End If
                If boi.GUID = "99fc0115-6c27-4814-aa85-a6a510da0922" Then
                    ' Attributwert geändert
                    CheckNeedsRefresh("TGRelatedVariants", ItemID, m_ProdVariants_NeedsRefresh)
                    CheckNeedsRefresh("TGRelatedGenProductInfo", ItemID, m_GenProductInfo_NeedsRefresh)
                    Return
                End If
            End If
        End If
    End Sub

    Protected Overrides Sub OnServerEventItemDeleted(ItemID As Long, boi As Infos.BusinessObjectInfo)
        MyBase.OnServerEventItemDeleted(ItemID, boi)
        ' Unlike the created and updated handlers, deletions are acted upon only when a host is
        ' present.
        If Visible AndAlso Host IsNot Nothing AndAlso boi.GUID = "959e06f0-d48b-4da1-aeb6-d024d1756f22" Then
            If IsProduct Then
                m_ProdVariants_NeedsRefresh = True
                m_GenProductInfo_NeedsRefresh = True
            End If
            If IsVariant Then
                m_AttribValsNeedsRefresh = True
            End If
        End If
    End Sub

    Protected Overrides Sub OnServerEventUpdateComplete()
        MyBase.OnServerEventUpdateComplete()

        If Visible Then
            If IsProduct Then
                If m_ProdVariants_NeedsRefresh Then
                    ' Each flag is cleared before RefreshData, so events raised during or after
                    ' the refresh can mark the grid again for the next batch.
                    m_ProdVariants_NeedsRefresh = False
                    CType(Host.Control("TGRelatedVariants"), Controls.TreeGrid).RefreshData()
                End If
                If m_GenProductInfo_NeedsRefresh Then
                    m_GenProductInfo_NeedsRefresh = False
                    CType(Host.Control("TGRelatedGenProductInfo"), Controls.TreeGrid).RefreshData()
                End If
            End If

            If IsVariant AndAlso m_AttribValsNeedsRefresh Then
                m_AttribValsNeedsRefresh = False
                CType(Host.Control("TGTypeRelatedProperties"), Controls.TreeGrid).RefreshData()
            End If
        End If
    End Sub

    Protected Overrides Sub OnSaveInternal(dbs As Database.DBScript, propertyResolver As Hashtable)
        MyBase.OnSaveInternal(dbs, propertyResolver)

        ' Runs only for saved records whose warehouse-managed flag was changed to False in this
        ' save. The check is queued into the same script as the save itself.
        If ID AndAlso Properties.Exists("ProductVariant_WarehouseManaged") AndAlso Properties("ProductVariant_WarehouseManaged").HasChanged AndAlso Not CBool(Properties("ProductVariant_WarehouseManaged").Value) Then
            ' The named mark is set before the check and reset to an empty mark after it, so the
            ' name applies only to this check.
            dbs.AddMark("WarehouseManagementCannotBeDeactivated")
            ' The union collects anything that still depends on warehouse management: warehouse
            ' positions in one status, and open purchase, sales and assembling documents that
            ' require delivery and are not in the excluded statuses. Each bracketed [{...}] token
            ' is resolved later by ReplaceSQL.
            Dim sql As String = "SELECT WarehousePlaceItem_ID FROM terpWarehousesPlacesItems WHERE WarehousePlaceItem_ProductVariant_ID = [{Item_ID}]
AND WarehousePlaceItem_Status_Dimension_ID=[{GetItemIDbyGuid(a5ae5899-5495-4934-9618-51565742b1b8)}]
UNION
"

            sql &= "SELECT PurchaseDocument_ID FROM terpPurchaseDocuments JOIN terpPurchaseDocumentsItems ON PurchaseDocumentItem_PurchaseDocument_ID = PurchaseDocument_ID
WHERE PurchaseDocumentItem_ProductVariant_ID = [{Item_ID}] AND PurchaseDocument_Edit_Status_Dimension_ID NOT IN ("
            sql &= "[{GetItemIDByGuid(189adb83-40e4-4860-a22f-0a1de4671d56)}],[{GetItemIDByGuid(14f7ee05-b4fa-4736-aeab-9be93d5230a8)}],[{GetItemIDByGuid(3f7ad2d2-8d4e-4cd6-9d1c-99c27f3166e6)}]"
            sql &= ") 
AND PurchaseDocumentItem_RequiresDelivery = 1
AND PurchaseDocument_BOID IN ([{GetBusinessObjectGroupMemberIDs(69b2bc60-b939-4e2b-ae8b-9ddd4768937a)}])
UNION
"
            sql &= "SELECT SalesDocument_ID FROM terpSalesDocuments JOIN terpSalesDocumentsItems ON SalesDocumentItem_SalesDocument_ID = SalesDocument_ID
"
            sql &= "WHERE SalesDocumentItem_ProductVariant_ID = [{Item_ID}] AND SalesDocument_Edit_Status_Dimension_ID NOT IN (
[{GetItemIDByGuid(189adb83-40e4-4860-a22f-0a1de4671d56)}],[{GetItemIDByGuid(14f7ee05-b4fa-4736-aeab-9be93d5230a8)}],[{GetItemIDByGuid(3f7ad2d2-8d4e-4cd6-9d1c-99c27f3166e6)}]
)
AND SalesDocumentItem_RequiresDelivery = 1
AND SalesDocument_BOID IN ([{GetBusinessObjectGroupMemberIDs(d66ed000-65a2-45ff-8f10-345655e87190)}])"

            ' The registry flag adds one more branch for sales documents from a second business
            ' object group. With the flag off, only the first sales group is checked.
            If Portal.RegistryEntryBoolean("4879dbe9-321b-46f7-9164-bd7ef86eca58") Then
                sql &= "
UNION
"
                sql &= "SELECT SalesDocument_ID FROM terpSalesDocuments JOIN terpSalesDocumentsItems ON SalesDocumentItem_SalesDocument_ID = SalesDocument_ID
"
                sql &= "WHERE SalesDocumentItem_ProductVariant_ID = [{Item_ID}] AND SalesDocument_Edit_Status_Dimension_ID NOT IN (
[{GetItemIDByGuid(189adb83-40e4-4860-a22f-0a1de4671d56)}],[{GetItemIDByGuid(14f7ee05-b4fa-4736-aeab-9be93d5230a8)}],[{GetItemIDByGuid(3f7ad2d2-8d4e-4cd6-9d1c-99c27f3166e6)}]
)
AND SalesDocumentItem_RequiresDelivery = 1
AND SalesDocument_BOID IN ([{GetBusinessObjectGroupMemberIDs(66290d02-35d2-44c4-b41b-4be250008eb1)}])"

            End If

            sql &= "
UNION
"

            sql &= "SELECT AssemblingDocument_ID FROM twofAssemblingDocuments JOIN twofAssemblingDocumentsItems ON AssemblingDocumentItem_AssemblingDocument_ID = AssemblingDocument_ID
"
            sql &= "WHERE AssemblingDocumentItem_ProductVariant_ID = [{Item_ID}] AND AssemblingDocument_Status_Dimension_ID NOT IN (
[{GetItemIDByGuid(9f292598-193f-4eb5-841e-f60b64712ec6)}],[{GetItemIDByGuid(41ad65ab-d9f2-4450-ba23-6c35a64f3f6e)}],[{GetItemIDByGuid(28b63885-176a-4715-8135-fdd3d24dbcb8)}]
)"

            sql = ReplaceSQL(sql, False, Nothing, False)
            ' With an Empty check, the save fails when the query returns any row, so a single
            ' pending document keeps warehouse management on.
            dbs.AddCheck(BW2Global.CheckType.Empty, sql)
            dbs.AddMark("")

        End If

    End Sub

    <BW2Browser.BusinessObjects.CallableAction(BW2Browser.BusinessObjects.CallableActionMode.OpenForWrite)>
    Public Overridable Sub CopyProductVariant()
        ' Ermittelt die "Daten" der Produktvariante, die kopiert werden können:

        Dim con As BW2Browser.Database.DBScript = Portal.CreateDBScript
        con.AddBeginTransaction()
        con.AddCommitAllTransactionsOnExecute()

        Dim bi As BusinessItem = CreateItemCopy()
        Try
            ' GetCopyOfCode derives the copy's code from the current code.
            bi.Properties("ProductVariant_Code").Value = GetCopyOfCode(CStr(Properties("ProductVariant_Code").Value))
            Dim SortOrder As Double = CDbl(Properties("ProductVariant_SortOrder").Value)
            ' The sort order is the current maximum within the same product plus one, so the copy
            ' ends up last among the product's variants.
            SortOrder = CDbl(GetSQLValue("SELECT Max(ProductVariant_SortOrder) FROM terpProductsVariants WHERE ProductVariant_Product_ID = " & Properties("ProductVariant_Product_ID").Value))
            bi.Properties("ProductVariant_SortOrder").Value = SortOrder + 1
            bi.SaveAndCloseToDBScript(con)

            ' Only attribute values whose attribute has no object restriction, or is restricted to
            ' the business object with that GUID, are copied to the new item.
            BusinessSuite.Attributes.AttributeManager.CopyAttributeValues(Me, con, CLng(Properties("ProductVariant_Product_ID").Value), ID, bi.GUID, "(Attribute_AvailableFor_BusinessObject_ID IS NULL OR Attribute_AvailableFor_BusinessObject_ID = " & CType(Portal.GetItemIDbyGUID("6c0f577e-43c8-41a5-9e21-507dec6a7e98"), String) & ")")

            con.Execute()

            ' Bi aus Datenbank frisch laden
            bi = OpenItem(bi.GUID, BusinessItem.OpenStyle.Normal)
            bi.Show()

        Catch ex As Exception

            ' On failure, the copy is closed before the exception is passed on, so no half-built
            ' item stays open.
            If bi IsNot Nothing Then
                bi.Close()
                bi = Nothing
            End If
            Throw ex

        End Try


    End Sub

    <BW2Browser.BusinessObjects.CallableAction(BW2Browser.BusinessObjects.CallableActionMode.OpenForWrite)>
    Public Sub CopyProductWizard()
        Dim copyWizard As BW2Browser.BusinessObjects.BusinessItem = CreateItem("c6a89145-98be-4558-887c-6a7bb8491bc6")
        ' The wizard receives the source item through its runtime ID and BO ID properties and does
        ' the copying itself.
        copyWizard.Properties("Runtime_Item_ID").Value = ID
        copyWizard.Properties("Runtime_Item_BOID").Value = BusinessObject.ID
        copyWizard.Show()
    End Sub

    <BW2Browser.BusinessObjects.CallableAction(BW2Browser.BusinessObjects.CallableActionMode.OpenForWrite)>
    Public Sub OverrideProductWizard()
        Dim overrideWizard As BW2Browser.BusinessObjects.BusinessItem = CreateItem("c576e1e8-2690-42e5-8b3c-dd6d539ff71c")
        ' The override wizard receives the same two runtime values as the copy wizard.
        overrideWizard.Properties("Runtime_Item_ID").Value = ID
        overrideWizard.Properties("Runtime_Item_BOID").Value = BusinessObject.ID
        overrideWizard.Show()
    End Sub

    <BW2Browser.BusinessObjects.CallableAction(BW2Browser.BusinessObjects.CallableActionMode.OpenForWrite)>
    Public Overridable Sub OpenDispositionView()
        Dim productVariantId As Long = 0
        ' Items without a ProductVariant_ID property keep 0, and the dialog is not opened for
        ' them.
        If Me.Properties.Exists("ProductVariant_ID") Then productVariantId = CType(Me.Properties("ProductVariant_ID").Value, Long)

        Dim targetDate As Date = Date.Today

        If productVariantId <> 0 Then
            ' The disposition dialog opens for this variant with today as its target date.
            Dim bi As Warehouse.Disposition = CType(Me.CreateItem("bb705d84-fa55-4c92-bc85-ab4d05c836d3"), Warehouse.Disposition)
            bi.Properties("Runtime_ProductVariant_ID").Value = productVariantId
            bi.Properties("Runtime_TargetDate").Value = targetDate
            bi.ShowDialog
        End If
    End Sub

    <BW2Browser.BusinessObjects.CallableAction(BW2Browser.BusinessObjects.CallableActionMode.SharedAction)>
    Public Shared Sub MigrateSalesPrice(aci As BW2Browser.BusinessObjects.ActionCallerInfo)
        ' The precondition check also saves and unlocks the calling product form when it is
        ' reserved or locked.
        If Not IsActionCallerInfoCorrectForPriceMigration(aci) Then
            Return
        End If

        ' The migration service is resolved from the container once per action and then used for
        ' every selected item.
        Dim priceMigrationService As PriceMigration.IPriceMigrationService = Nortavex.ContainerFactory.GetItem(Of PriceMigration.IPriceMigrationService)()

        For Each uniqueId As Nortavex.ObjectModel.ItemUniqueId In aci.RelatedItemUniqueIdRange
            ' Items whose BOID equals the VariantProduct object ID are skipped. Every other
            ' selected item has its sales price migrated by ID.
            If uniqueId.Boid <> Nortavex.Business.Constants.Products.Objects.VariantProduct.Id Then
                priceMigrationService.MigrateSalesPrice(uniqueId.Id)
            End If
        Next
    End Sub

    <BW2Browser.BusinessObjects.CallableAction(BW2Browser.BusinessObjects.CallableActionMode.SharedAction)>
    Public Shared Sub MigratePurchasePrice(aci As BW2Browser.BusinessObjects.ActionCallerInfo)

        If Not IsActionCallerInfoCorrectForPriceMigration(aci) Then
            Return
        End If

        Dim priceMigrationService As PriceMigration.IPriceMigrationService = Nortavex.ContainerFactory.GetItem(Of PriceMigration.IPriceMigrationService)()

        For Each uniqueId As Nortavex.ObjectModel.ItemUniqueId In aci.RelatedItemUniqueIdRange
            ' Uses the same BOID filter as MigrateSalesPrice, but calls the purchase price
            ' migration.
            If uniqueId.Boid <> Nortavex.Business.Constants.Products.Objects.VariantProduct.Id Then
                priceMigrationService.MigratePurchasePrice(uniqueId.Id)
            End If
        Next
    End Sub

    Private Shared Function IsActionCallerInfoCorrectForPriceMigration(aci As BW2Browser.BusinessObjects.ActionCallerInfo) As Boolean

        ' With no items in the range, nothing is migrated and the calling form is left as it is.
        If Not aci.RelatedItemUniqueIdRange.Any Then
            Return False
        End If

        Dim callingBi As BusinessItem = aci.GetCallingBusinessItem(False)

        If TypeOf callingBi Is ProductBase Then
            ' A calling product form that is reserved or locked is saved and unlocked first, so
            ' its pending changes are stored before prices are migrated.
            If callingBi.Reserved OrElse callingBi.Locked Then
                callingBi.SaveAndUnlock()
            End If
        End If

        Return True
    End Function

    Public Overloads Shared Function GetProductVariant_Product_ID(ByVal portal As OblaTec.BW2Browser.Portal, ProductVariant_ID As Long) As Long
        ' The cache is tried first: an entry with a Product_ID field returns that value, and
        ' otherwise one with ProductVariant_Product_ID. Only when neither is available is the
        ' database queried.
        If portal.Cache.CacheExists(ProductVariant_ID) AndAlso portal.Cache.GetCacheFieldIndex(portal.Cache.GetItemBOID(ProductVariant_ID), "Product_ID") >= 0 Then
            Return portal.Cache.GetItemID(ProductVariant_ID, "[{Product_ID}]")
        ElseIf portal.Cache.CacheExists(ProductVariant_ID) AndAlso portal.Cache.GetCacheFieldIndex(portal.Cache.GetItemBOID(ProductVariant_ID), "ProductVariant_Product_ID") >= 0 Then
            Return portal.Cache.GetItemID(ProductVariant_ID, "[{ProductVariant_Product_ID}]")
        Else
            ' COALESCE returns the variant's product ID. When that is NULL, it falls back to the
            ' Product_ID joined on the same ID value.
            Return CLng(portal.GetSQLValue("SELECT COALESCE(ProductVariant_Product_ID, Product_ID) FROM terpProductsVariants LEFT JOIN terpProducts ON ProductVariant_ID=Product_ID WHERE ProductVariant_ID=" & ProductVariant_ID))
        End If
    End Function
    <BW2Browser.BusinessObjects.CallableAction(BW2Browser.BusinessObjects.CallableActionMode.OpenForWrite)>
    Public Overridable Sub ChangeProductUnit()
        ' The unit can change only while no warehouse, document, bill-of-material or assembling
        ' row references the product. Otherwise the change is refused with ChangeUnitError.
        If CanChangeProductUnit() Then
            Dim style As BW2Browser.Forms.MessageBoxButton = BW2Browser.Forms.MessageBoxButton.OK
            Dim unitId As Long = Browse(Properties("Product_Unit_ID").BrowseGUID, 0, String.Empty, String.Empty, style)
            ' Browse may set style to Cancel; in that case the unit stays unchanged and nothing is
            ' saved.
            If style <> BW2Browser.Forms.MessageBoxButton.Cancel Then
                Properties("Product_Unit_ID").Value = unitId
                Save()
            End If
        Else
            Throw New BW2CancelledException("ChangeUnitError")
        End If
    End Sub

#End Region

#Region "TGRelatedVariants"
    ''' <summary>
    ''' Attribute descriptors returned by AddAttributesInfo for the variant grid. They drive the
    ''' attribute columns and the edit handlers for that grid.
    ''' </summary>
    Private m_ProdVariants_Attributes As System.Collections.SortedList
    ''' <summary>
    ''' Guard that stops nested refresh handling while the variant table is loaded or its columns
    ''' are rebuilt.
    ''' </summary>
    Private m_ProdVariants_IgnoreRefreshData As Boolean = False
    ''' <summary>
    ''' Set when RefreshingData has produced a new table. The DataRefreshed handler consumes it to
    ''' rebuild the columns once.
    ''' </summary>
    Private m_ProdVariants_DataRefreshed As Boolean = False
    ''' <summary>
    ''' Set by server events and consumed by OnServerEventUpdateComplete to refresh the variant
    ''' grid.
    ''' </summary>
    Private m_ProdVariants_NeedsRefresh As Boolean = False
    Private m_ProdVariants_AttributeDropped As Boolean = False

    ''' <summary>
    ''' Assigned from the sender on each refresh. Because it is declared WithEvents, the grid's
    ''' DataRefreshed event reaches m_TGProducts_DataRefreshed.
    ''' </summary>
    Private WithEvents m_TGProducts As Controls.TreeGrid

    ''' <summary>
    ''' Handles the related variants grid: it loads rows and attribute columns on refresh, mirrors
    ''' drops, disables actions for unsaved products, creates variants and routes cell edits to the
    ''' attribute helpers.
    ''' </summary>
    Private Sub HandleProductVariants(sender As OblaTec.BW2Browser.Forms.Control, e As OblaTec.BW2Browser.Forms.ControlEventArg)
        If TypeOf e Is Controls.TreeGrid.RefreshingData Then
            If m_ProdVariants_IgnoreRefreshData = False Then
                Try
                    m_ProdVariants_IgnoreRefreshData = True

                    Dim CRD As Controls.TreeGrid.RefreshingData = CType(e, Controls.TreeGrid.RefreshingData)
                    CRD.Handled = True

                    m_TGProducts = CType(sender, OblaTec.BW2Browser.Controls.TreeGrid)

                    Dim SelectedFilterSQL As String = m_TGProducts.GetSelectedFilterSQL
                    ' A non-empty grid filter is appended with AND. For example, a filter F gives
                    ' WHERE ProductVariant_Product_ID = 7 AND F.
                    If SelectedFilterSQL <> "" Then
                        SelectedFilterSQL = " AND " & SelectedFilterSQL
                    End If

                    ' The column list comes from the overridable OnGetProductVariantColumns. It
                    ' must include ProductVariant_ID, which the attribute merge and the selection
                    ' use as the key.
                    Dim Columns As String = OnGetProductVariantColumns()
                    Dim sql As String = "SELECT " & Columns
                    sql &= " FROM terpProductsVariants INNER JOIN terpProductsVariants2 ON ProductVariant2_ID = ProductVariant_ID "
                    sql &= "WHERE ProductVariant_Product_ID = " & ID & SelectedFilterSQL
                    Dim tab As OblaTec.BW2Browser.Tools.Table = GetTable(sql)

                    ' Variant attributes are those with ItemAttribute_CustomBit01 = 0, whereas the
                    ' general-info grid uses 1. Both are further limited to attributes without an
                    ' object restriction or restricted to the object with that GUID.
                    Dim whereSql As String = "ItemAttribute_CustomBit01 = 0 AND (Attribute_AvailableFor_BusinessObject_ID IS NULL OR Attribute_AvailableFor_BusinessObject_ID = " & CType(Portal.GetItemIDbyGUID("6c0f577e-43c8-41a5-9e21-507dec6a7e98"), String) & ")"
                    m_ProdVariants_Attributes = Attributes.AttributeManager.AddAttributesInfo(Me, tab, "ProductVariant_ID", whereSql)

                    ' The previously selected variant is selected again in the new table by
                    ' looking up its ID in the grid's ID column.
                    tab.CurrentRowIndex = tab.GetRowIndex(m_TGProducts.SelectedItemID, m_TGProducts.IDColumn)

                    CRD.Table = tab

                    m_ProdVariants_DataRefreshed = True

                Finally
                    m_ProdVariants_IgnoreRefreshData = False
                End Try
            End If

        ElseIf TypeOf e Is Controls.TreeGrid.DragDropEvent Then
            CType(Host.Control("TGVariants"), Controls.TreeGrid).Refresh()

        ElseIf TypeOf e Is Controls.TreeGrid.QueryMenuItemEnabled Then
            Dim emie As OblaTec.BW2Browser.Controls.TreeGrid.QueryMenuItemEnabled = CType(e, OblaTec.BW2Browser.Controls.TreeGrid.QueryMenuItemEnabled)
            ' While the product is unsaved, the New, Open and Delete actions are disabled. For
            ' Custom, the attribute configuration menu is disabled instead.
            If ID = 0 AndAlso (emie.Key = "NewItem" OrElse emie.Key = "OpenItem" OrElse emie.Key = "DeleteItem" OrElse emie.Key = "Custom") Then
                If emie.Key = "Custom" Then
                    Menus("ConfigureProductVariantsAttributes").Enabled = False
                Else
                    ' Not avaiable if product is not saved yet.
                    emie.Handled = True
                    emie.Return = False
                End If
                Exit Sub
            End If
        Else

            If e.Name = "MenuItem.NewItem" Then

                e.Handled = True

                ' Creates a variant for this product with the next sort order. Unlike the
                ' TGVariants path, it does not save the product first; NewItem is already disabled
                ' while ID is 0.
                Dim bi As BW2Browser.BusinessObjects.BusinessItem = CreateItem("1d825345-757b-4da8-8c50-751924548817")
                bi.Properties("ProductVariant_Product_ID").Value = ID
                Dim SortOrder As Double = CDbl(GetSQLValue("SELECT Max(ProductVariant_SortOrder) FROM terpProductsVariants WHERE ProductVariant_ID = " & ID))
                bi.Properties("ProductVariant_SortOrder").Value = SortOrder + 1
                bi.Show()

            ElseIf TypeOf e Is Controls.TreeGrid.BeforeEditCell Then
                BeforeEditCell(CType(e, Controls.TreeGrid.BeforeEditCell), CType(sender, Controls.TreeGrid), "ProductVariant_ID", m_ProdVariants_Attributes)
            ElseIf TypeOf e Is Controls.TreeGrid.AfterEditCell Then
                AfterEditCell(CType(e, Controls.TreeGrid.AfterEditCell), CType(sender, Controls.TreeGrid), m_ProdVariants_Attributes)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lets a grid cell edit an attribute value item instead of the table. The field name is taken
    ''' from the source column when the column is translated, and the attribute value is looked up
    ''' for this item and the row's related item.
    ''' </summary>
    Private Sub BeforeEditCell(CEA As Controls.TreeGrid.BeforeEditCell, TG As Controls.TreeGrid, ColumnName As String, Attribs As SortedList)
        Dim FieldName As String = ""
        If TG.InnerTable.Columns.Column(CEA.ColumnIndex).IsTranslated Then
            FieldName = TG.InnerTable.Columns.Column(TG.InnerTable.Columns.Column(CEA.ColumnIndex).TranslatedFrom).Name
        Else
            FieldName = TG.InnerTable.Columns.Column(CEA.ColumnIndex).Name
        End If

        Dim relatedItem As Long = CType(TG.InnerTable.GetValue(CEA.RowIndex, ColumnName), Long)

        Dim av As Attributes.AttributeManager.AttributeValue = Attributes.AttributeManager.GetAttributeValue(Me, Attribs, FieldName, ID, relatedItem)


        ' Only an existing value with both ID and BOID set gets a temporary editor property, named
        ' Runtime_ plus the attribute name and carrying the attribute's browse GUID and validation
        ' SQL. Other cells keep the grid's default editing.
        If av.ID <> 0 AndAlso av.BOID <> 0 Then
            Dim prop As New BW2Browser.BusinessObjects.BusinessProperty("Runtime_" & av.Attribute.Name, av.Attribute.PropertyDataType, Me, Nothing)
            prop.BrowseGUID = av.Attribute.BrowseGUID
            prop.UserValidationRuleSQL = av.Attribute.BrowseRestriction

            CEA.ID = av.ID
            CEA.BOID = av.BOID
            CEA.EditProperty = prop
            CEA.Handled = True
        End If
    End Sub


    ''' <summary>
    ''' Writes an edited attribute value back to both the edit item and the grid table. The editor
    ''' property name without its Runtime_ prefix selects the attribute.
    ''' </summary>
    Private Sub AfterEditCell(CEA As Controls.TreeGrid.AfterEditCell, TG As Controls.TreeGrid, Attribs As SortedList)
        Dim ColName As String = If(CEA.EditProperty.Name, "")
        Dim s As String = "Runtime_"
        ' The name must be longer than the prefix. For example, Runtime_Color becomes Color, while
        ' a name that is only Runtime_ is ignored.
        If ColName.Length > s.Length Then
            Dim tab As Table = TG.InnerTable
            Dim v As Object = CEA.EditProperty.Value
            Dim col As BW2Browser.Tools.Column = tab.Columns.Column(CEA.ColumnIndex)
            ColName = ColName.Substring(s.Length)

            For Each i In Attribs.Keys
                Dim att As Attributes.AttributeManager.Attribute = CType(Attribs(i), Attributes.AttributeManager.Attribute)

                ' The name is compared with each attribute without regard to case, and the first
                ' match ends the loop. A translated column stores the value in its source column.
                If String.Compare(ColName, att.Name, True) = 0 Then
                    CEA.EditItem.Properties("AttributeValue_Value").Value = v
                    If col.IsTranslated Then
                        tab.SetValue(CEA.RowIndex, col.TranslatedFrom, v)
                    Else
                        tab.SetValue(CEA.RowIndex, CEA.ColumnIndex, v)
                    End If
                    CEA.Handled = True
                    Return
                End If
            Next
        End If
    End Sub

    Private Function CanChangeProductUnit() As Boolean
        ' UNION ALL keeps every reference, so the count is the total number of uses across the
        ' five tables. For example, two sales items plus one bill-of-material item give 3, which
        ' blocks the unit change.
        Dim sql As String = $"
Select Count(*)
from (
SELECT 
    WarehousePlaceItem_Product_ID
FROM 
    terpWarehousesPlacesItems
WHERE 
    WarehousePlaceItem_Product_ID = {ID}

UNION ALL

SELECT 
    SalesDocumentItem_Product_ID
FROM 
    terpSalesDocumentsItems
WHERE 
    SalesDocumentItem_Product_ID = {ID}

UNION ALL

SELECT PurchaseDocumentItem_Product_ID
FROM 
    terpPurchaseDocumentsItems
WHERE 
    PurchaseDocumentItem_Product_ID = {ID}

UNION ALL

SELECT BillOfMaterialItem_Product_ID
FROM 
    twofBillOfMaterialsItems
WHERE 
    BillOfMaterialItem_Product_ID = {ID}

UNION ALL

SELECT AssemblingDocument_BillOfMaterial_Product_ID
FROM 
    twofAssemblingDocuments
WHERE 
    AssemblingDocument_BillOfMaterial_Product_ID = {ID}

	) productUsageCount"

        If CLng(Portal.GetSQLValue(sql)) = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region "TGCriterias"
    Private Sub HandleCriterias(sender As OblaTec.BW2Browser.Forms.Control, e As OblaTec.BW2Browser.Forms.ControlEventArg)
        If TypeOf e Is Controls.TreeGrid.QueryMenuItemEnabled Then
            Dim emie As OblaTec.BW2Browser.Controls.TreeGrid.QueryMenuItemEnabled = CType(e, OblaTec.BW2Browser.Controls.TreeGrid.QueryMenuItemEnabled)
            ' For an unsaved record, New, Open and Delete are disabled. For a saved one, only
            ' opening rows of the business object with that GUID is disabled.
            If ID = 0 Then
                If emie.Key = "NewItem" OrElse emie.Key = "OpenItem" OrElse emie.Key = "DeleteItem" Then
                    emie.Handled = True
                    emie.Return = False
                    Exit Sub
                End If
            Else
                If emie.Key = "OpenItem" AndAlso emie.Source_BOID = Portal.GetItemIDbyGUID("959e06f0-d48b-4da1-aeb6-d024d1756f22") Then
                    emie.Handled = True
                    emie.Return = False
                    Exit Sub
                End If
            End If


        ElseIf TypeOf e Is Controls.TreeGrid.QueryHideNewItemMember Then
            Dim qhi As Controls.TreeGrid.QueryHideNewItemMember = CType(e, Controls.TreeGrid.QueryHideNewItemMember)
            ' For that business object, the New entry uses the CriteriaLink caption as both
            ' caption and tooltip. It is hidden when the user lacks create permission on the
            ' object with the other GUID.
            If qhi.BusinessObjectInfo IsNot Nothing AndAlso qhi.BusinessObjectInfo.GUID = "959e06f0-d48b-4da1-aeb6-d024d1756f22" Then
                qhi.Handled = True
                qhi.CaptionKey = GetCaptionByKey("CriteriaLink")
                qhi.TooltipKey = qhi.CaptionKey

                If Portal.User.HasPermission("a6da3100-5dee-4a52-b79b-8f25fe968d39", Nortavex.ObjectModel.ItemPermission.Create) = False Then
                    ' If recipute does not have access to the object, do not shw the new action
                    qhi.Show = False
                End If
                Exit Sub
            End If

        ElseIf TypeOf e Is Controls.TreeGrid.QueryTooltipText Then

            Dim qt As Controls.TreeGrid.QueryTooltipText = CType(e, Controls.TreeGrid.QueryTooltipText)
            Dim tg As Controls.TreeGrid = CType(sender, Controls.TreeGrid)
            ' The row index and table size are checked before the BOID cell is read, so hovering
            ' outside the rows does not index into the table.
            If tg.BOIDColumn = qt.ColumnName AndAlso qt.RowIndex >= 0 AndAlso tg.InnerTable.RowCount > 0 AndAlso CLng(tg.InnerTable.GetValue(qt.RowIndex, tg.BOIDColumn)) = Portal.GetItemIDbyGUID("959e06f0-d48b-4da1-aeb6-d024d1756f22") Then
                qt.Handled = True
                qt.Text = GetCaptionByKey("CriteriaLink")
                Exit Sub
            End If

        Else
            If e.Name = "MenuItem.NewItem" Then
                e.Handled = True
                Dim tg As Controls.TreeGrid = CType(sender, Controls.TreeGrid)
                Dim mi As OblaTec.BW2Browser.Tools.MenuItem = tg.MenuItem.Item("NewItem")
                ' The selected entry of the New dropdown decides which helper runs. An entry that
                ' matches neither key, or no selection, creates nothing.
                If TypeOf mi Is OblaTec.BW2Browser.Tools.DropDownButtonMenuItem AndAlso CType(mi, OblaTec.BW2Browser.Tools.DropDownButtonMenuItem).SelectedItem IsNot Nothing Then
                    Select Case CType(mi, OblaTec.BW2Browser.Tools.DropDownButtonMenuItem).SelectedItem.Key
                        Case "62240a1c-6555-49fd-af04-c6ac0e83f25e"
                            ' Wertebereiche über Attribut transportieren
                            BrowseAndCreateAttributeValueRanges(Me, tg, "d3832fee-f005-48ff-9230-36a48c6af5d9", "Attribute_AvailableFor_BusinessObject_ID = " & CType(Portal.GetItemIDbyGUID("6c0f577e-43c8-41a5-9e21-507dec6a7e98"), String), True, "Attribute_ID", False, Nothing)
                        Case "959e06f0-d48b-4da1-aeb6-d024d1756f22"
                            BrowseAndCreateItemAttributes(Me, tg, "62240a1c-6555-49fd-af04-c6ac0e83f25e", "AttributeValueRange_Item_ID IN ( SELECT ItemRelation_Second_Item_ID FROM terpItemsRelations INNER JOIN terpProductsVariants ON ProductVariant_ID = ItemRelation_First_Item_ID WHERE ProductVariant_Product_ID = " & ID & " )", True, "", False, Nothing)
                    End Select
                End If
            ElseIf TypeOf e Is Controls.TreeGrid.RefreshingData Then
                Dim CRD As Controls.TreeGrid.RefreshingData = CType(e, Controls.TreeGrid.RefreshingData)
                CRD.Handled = True

                ' The grid's own table is kept and only its attribute value ranges are translated.
                BusinessSuite.Attributes.AttributeManager.TranslateAttributeValuesRanges(CRD.Table, Portal)

            ElseIf TypeOf e Is Controls.TreeGrid.DragDropEvent Then
                Dim ddev As Controls.TreeGrid.DragDropEvent = CType(e, Controls.TreeGrid.DragDropEvent)
                ddev.Handled = True

                Dim tg As Controls.TreeGrid = CType(sender, Controls.TreeGrid)

                ddev.DropAllowed = True

                ' Drops are always allowed, and the hierarchical table tool rebuilds the order
                ' from the grid table, keyed by AttributeValueRange_ID.
                Dim hlh As New Tools.HierarchicalTableTool(Portal, tg.InnerTable, "AttributeValueRange_ID", "", "SortOrder")
                hlh.PrepareDrop("terpAttributesValuesRanges", "AttributeValueRange_BOID")

                Dim DBS As BW2Browser.Database.DBScript = Portal.CreateDBScript
                DBS.AddBeginTransaction()
                DBS.AddCommitAllTransactionsOnExecute()

                ' SortOrder Ermittlung.
                hlh.OrderStyle = BW2Browser.Tools.TableUtilities.LevelOrder.OrderStyle.ResetOrder

                ' Alternative Orderfield (first level)"
                hlh.AddAlternativeOrderTable(Portal.GetItemIDbyGUID("959e06f0-d48b-4da1-aeb6-d024d1756f22"), "terpItemsAttributes", "ItemAttribute_ID", "ItemAttribute_SortOrder")
                hlh.AddAlternativeOrderTable(0, "terpAttributesValuesRanges", "AttributeValueRange_ID", "AttributeValueRange_SortOrder")

                ' The new ordering is written into a transactional script and executed before the
                ' grid reloads, so the reload shows the stored order.
                hlh.DropAs(DBS, ddev.DragSource_ID, ddev.DropTarget_ID, ddev.DropIntention)
                DBS.Execute()
                tg.RefreshData()

            End If
        End If

    End Sub
#End Region

#Region "TGGenProductInfo"
#Region "TGRelatedVariants"
    ''' <summary>
    ''' Sets the passed flag when ItemID appears in any long-typed column of the named grid. It
    ''' never clears the flag, and errors such as a missing grid are logged instead of thrown.
    ''' </summary>
    Private Sub CheckNeedsRefresh(TGName As String, ItemID As Long, ByRef NeedsRefresh As Boolean)
        Try
            Dim tg As Controls.TreeGrid = Host.Control(TGName)
            For i1 As Integer = 0 To tg.InnerTable.Columns.Count - 1
                Dim col As BW2Browser.Tools.Column = tg.InnerTable.Columns.Column(i1)
                If col.DataType = BW2Global.DataTypeEnum.tLong OrElse col.DataType = BW2Global.DataTypeEnum.tLong Then
                    If tg.InnerTable.GetRowIndex(ItemID, col.Name) >= 0 Then
                        NeedsRefresh = True
                        Exit For
                    End If
                End If
            Next

        Catch ex As Exception
            Portal.Trace.Log(ex, Me)
        End Try
    End Sub

    ''' <summary>
    ''' Overridable column list for the variant query. The columns and rules added later refer to
    ''' these names, so an override must keep them.
    ''' </summary>
    Protected Overridable Function OnGetProductVariantColumns() As String
        Return "ProductVariant_ID, ProductVariant_BOID, ProductVariant_Code, ProductVariant_StatusFromDate, ProductVariant_StatusToDate, ProductVariant_SortOrder, ProductVariant_Parent_ProductVariant_ID, ProductVariant_CatalogStatus_Dimension_ID, ProductVariant_Active"
    End Function

#End Region

#End Region

#Region "TGGenProductInfo"
    ''' <summary>
    ''' Attribute descriptors for the general-info grid, used for its attribute columns and cell
    ''' edits.
    ''' </summary>
    Private m_GenProductInfo_Attributes As System.Collections.SortedList
    ''' <summary>
    ''' Guard that stops nested refresh handling while the general-info table is loaded or its
    ''' columns are rebuilt.
    ''' </summary>
    Private m_GenProductInfo_IgnoreRefreshData As Boolean = False
    ''' <summary>
    ''' Set when a new general-info table was loaded, so the following DataRefreshed event rebuilds
    ''' the columns once.
    ''' </summary>
    Private m_GenProductInfo_DataRefreshed As Boolean = False
    ''' <summary>
    ''' Set by server events and consumed in OnServerEventUpdateComplete to refresh the general-info
    ''' grid.
    ''' </summary>
    Private m_GenProductInfo_NeedsRefresh As Boolean = False

    ''' <summary>
    ''' Captured from the sender during refresh, so its DataRefreshed event reaches
    ''' m_TGGenProductInfos_DataRefreshed.
    ''' </summary>
    Private WithEvents m_TGGenProductInfos As Controls.TreeGrid

    Private Sub m_TGProducts_DataRefreshed(sender As Controls.TreeGrid) Handles m_TGProducts.DataRefreshed
        'ProductVariant
        If m_ProdVariants_IgnoreRefreshData = False AndAlso m_ProdVariants_DataRefreshed Then
            m_ProdVariants_DataRefreshed = False
            ConfigureProductVariantColumns(m_TGProducts, m_ProdVariants_Attributes)
        End If
    End Sub

    Private Sub ConfigureProductVariantColumns(TG As Controls.TreeGrid, Attributes As SortedList)
        Try
            ' Both guards are raised so that RefreshDataLocal during the rebuild does not start
            ' another RefreshingData or DataRefreshed cycle. Finally lowers them even when the
            ' rebuild fails.
            m_ProdVariants_IgnoreRefreshData = True
            TG.IgnoreRefresh = True

            TG.Columns.Clear()
            OnAddProductVariantsColumns(TG, Attributes)
            TG.RefreshDataLocal()
            TG.AutosizeColumnsToOptimalWidth()

            AddProductVariantsRules(TG)

        Catch ex As Exception
            Portal.Trace.Log(ex, Me)
        Finally
            m_ProdVariants_IgnoreRefreshData = False
            TG.IgnoreRefresh = False
        End Try

    End Sub

    ''' <summary>
    ''' Overridable hook for the variant grid columns. The default adds the fixed columns followed
    ''' by one column for each attribute.
    ''' </summary>
    Protected Overridable Sub OnAddProductVariantsColumns(TG As Controls.TreeGrid, Attributes As SortedList)
        AddProductVariantColumns(TG, Attributes)
    End Sub

    Private Sub AddProductVariantColumns(TG As Controls.TreeGrid, Attributes As SortedList)
        ' Columns
        TG.Columns.AddAsPicture("ProductVariant_BOID", "Short", "table_columnheader_objecttype", "", False, "", False)
        TG.Columns.Add("ProductVariant_StatusToDate", "", "Medium", "", True)
        TG.Columns.Add("ProductVariant_StatusFromDate", "", "Medium", "", True)
        TG.Columns.Add("ProductVariant_CatalogStatus_Dimension_ID", "", "Medium", "", True)
        TG.Columns.Add("ProductVariant_Active", "", "Medium", "", True)

        TG.Columns.Add("ProductVariant_Code", "", "Medium", "", False)
        TG.Columns.Add("ProductVariant_ID", "ProductVariant_ID", "Medium", "VariantCodeDescription", False)

        ' Only the fixed columns exist at this point, so they are made read-only. The attribute
        ' columns added below stay editable through BeforeEditCell.
        For i1 As Integer = 0 To TG.Columns.Count - 1
            TG.Columns(i1).IsReadOnly = True
        Next i1

        ' Attribute
        For Each value In Attributes.Keys
            Dim Att As Attributes.AttributeManager.Attribute = CType(Attributes(value), Attributes.AttributeManager.Attribute)
            ' Attributes with a browse GUID pass their name as the second argument, the same way
            ' ProductVariant_ID is added with its name. Every attribute column gets the
            ' attribute's current caption.
            If Att.BrowseGUID <> "" Then
                TG.Columns.Add(Att.Name, Att.Name, "Medium", "", False)
            Else
                TG.Columns.Add(Att.Name, "", "Medium", "", False)
            End If
            TG.Columns(Att.Name).CurrentCaption = Att.CurrentCaption
        Next
    End Sub

    Protected Overridable Sub OnAddProductVariantsRules(TG As Controls.TreeGrid)
        ' Rules are cleared first, so rebuilding the columns does not accumulate duplicates. They
        ' compare hidden status date and catalog status columns with current-date and dimension
        ' placeholders, which TranslateValues resolves after all rules are added.
        TG.Rules.Clear()
        TG.Rules.Add(TG.Columns.GetHiddenColumn("ProductVariant_StatusToDate"), Controls.TreeGridRules.RuleOperator.BiggerEqual, "[{CurrentDate}]",,, Drawing.Color.Gray, "", TriState.UseDefault, TriState.True)
        TG.Rules.Add(TG.Columns.GetHiddenColumn("ProductVariant_StatusFromDate"), Controls.TreeGridRules.RuleOperator.SmallerEqual, "[{CurrentDate}]",,, Drawing.Color.Gray, "", TriState.UseDefault, TriState.True)
        TG.Rules.Add(TG.Columns.GetHiddenColumn("ProductVariant_CatalogStatus_Dimension_ID"), Controls.TreeGridRules.RuleOperator.Equal, "[{GetItemIDByGUID(81dfb0c7-6e89-4afc-9f7c-fe6e4dd0f15a)}]",,, Drawing.Color.Green)
        TG.Rules.Add(TG.Columns.GetHiddenColumn("ProductVariant_CatalogStatus_Dimension_ID"), Controls.TreeGridRules.RuleOperator.Equal, "[{GetItemIDByGUID(57b25a8a-8b2c-497d-8fe1-fcc88fdf4552)}]",,, Drawing.Color.Blue)
        TG.Rules.TranslateValues()
    End Sub

    Private Sub AddProductVariantsRules(TG As Controls.TreeGrid)
        ' Goes through the overridable hook, so derived classes can replace the rules.
        OnAddProductVariantsRules(TG)
    End Sub

    ''' <summary>
    ''' Mirrors HandleProductVariants for the general-info grid: it loads item additionals with
    ''' their attribute columns, disables actions for unsaved products, creates entries and routes
    ''' cell edits.
    ''' </summary>
    Private Sub HandleGenProductInfo(sender As OblaTec.BW2Browser.Forms.Control, e As OblaTec.BW2Browser.Forms.ControlEventArg)
        If TypeOf e Is Controls.TreeGrid.RefreshingData Then
            If m_GenProductInfo_IgnoreRefreshData = False Then
                Try
                    m_GenProductInfo_IgnoreRefreshData = True

                    Dim CRD As Controls.TreeGrid.RefreshingData = CType(e, Controls.TreeGrid.RefreshingData)
                    CRD.Handled = True

                    m_TGGenProductInfos = CType(sender, OblaTec.BW2Browser.Controls.TreeGrid)

                    Dim SelectedFilterSQL As String = m_TGGenProductInfos.GetSelectedFilterSQL
                    If SelectedFilterSQL <> "" Then
                        SelectedFilterSQL = " AND " & SelectedFilterSQL
                    End If

                    Dim Columns As String = OnGetGenProductInfoColumns()
                    Dim sql As String = "SELECT " & Columns
                    ' Loads the additional rows of this item, with the grid filter appended with
                    ' AND when it is set.
                    sql &= " FROM terpItemsAdditionals WHERE ItemAdditional_Item_ID = " & ID & SelectedFilterSQL
                    Dim tab As OblaTec.BW2Browser.Tools.Table = GetTable(sql)

                    Dim whereSql As String = "ItemAttribute_CustomBit01 = 1 AND (Attribute_AvailableFor_BusinessObject_ID IS NULL OR Attribute_AvailableFor_BusinessObject_ID = " & CType(Portal.GetItemIDbyGUID("6c0f577e-43c8-41a5-9e21-507dec6a7e98"), String) & ")"
                    ' Only attributes with ItemAttribute_CustomBit01 = 1 are merged into this
                    ' table, keyed by ItemAdditional_ID.
                    m_GenProductInfo_Attributes = Attributes.AttributeManager.AddAttributesInfo(Me, tab, "ItemAdditional_ID", whereSql)

                    CRD.Table = tab

                    m_GenProductInfo_DataRefreshed = True

                Finally
                    m_GenProductInfo_IgnoreRefreshData = False
                End Try
            End If

        ElseIf TypeOf e Is Controls.TreeGrid.QueryMenuItemEnabled Then
            Dim emie As OblaTec.BW2Browser.Controls.TreeGrid.QueryMenuItemEnabled = CType(e, OblaTec.BW2Browser.Controls.TreeGrid.QueryMenuItemEnabled)
            If ID = 0 AndAlso (emie.Key = "NewItem" OrElse emie.Key = "OpenItem" OrElse emie.Key = "DeleteItem" OrElse emie.Key = "Custom") Then
                If emie.Key = "Custom" Then
                    Menus("ConfigureGenProductInfoAttributes").Enabled = False
                Else
                    ' Not avaiable if product is not saved yet.
                    emie.Handled = True
                    emie.Return = False
                End If
                Exit Sub
            End If
        Else
            If e.Name = "MenuItem.NewItem" Then

                e.Handled = True

                ' A new additional is bound to this item, with its sort order set to the current
                ' maximum plus one.
                Dim bi As BW2Browser.BusinessObjects.BusinessItem = CreateItem("aead1d84-e8ce-41b5-bd91-3c5654471abe")
                bi.Properties("ItemAdditional_Item_ID").Value = ID
                Dim SortOrder As Double = CDbl(GetSQLValue("SELECT Max(ItemAdditional_SortOrder) FROM terpItemsAdditionals WHERE ItemAdditional_ID = " & ID))
                bi.Properties("ItemAdditional_SortOrder").Value = SortOrder + 1
                bi.Show()

            ElseIf TypeOf e Is Controls.TreeGrid.BeforeEditCell Then
                BeforeEditCell(CType(e, Controls.TreeGrid.BeforeEditCell), CType(sender, Controls.TreeGrid), "ItemAdditional_ID", m_GenProductInfo_Attributes)
            ElseIf TypeOf e Is Controls.TreeGrid.AfterEditCell Then
                AfterEditCell(CType(e, Controls.TreeGrid.AfterEditCell), CType(sender, Controls.TreeGrid), m_GenProductInfo_Attributes)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Overridable column list. It must keep ItemAdditional_ID and the columns used by the column
    ''' and rule builders.
    ''' </summary>
    Protected Overridable Function OnGetGenProductInfoColumns() As String
        Return "ItemAdditional_ID, ItemAdditional_BOID, ItemAdditional_Status_Dimension_ID, ItemAdditional_SortOrder, ItemAdditional_Parent_ItemAdditional_ID"
    End Function

    Private Sub m_TGGenProductInfos_DataRefreshed(sender As Controls.TreeGrid) Handles m_TGGenProductInfos.DataRefreshed
        'GenProductInfo
        If m_GenProductInfo_IgnoreRefreshData = False AndAlso m_GenProductInfo_DataRefreshed Then
            m_GenProductInfo_DataRefreshed = False
            ConfigureGenProductInfoColumns(m_TGGenProductInfos, m_GenProductInfo_Attributes)
        End If
    End Sub

    Private Sub ConfigureGenProductInfoColumns(TG As Controls.TreeGrid, Attributes As SortedList)
        Try
            ' Raises both guards so the local reload during the rebuild is not handled again, and
            ' lowers them in Finally.
            m_GenProductInfo_IgnoreRefreshData = True
            TG.IgnoreRefresh = True

            TG.Columns.Clear()
            OnAddGenProductInfoColumns(TG, Attributes)
            TG.RefreshDataLocal()
            TG.AutosizeColumnsToOptimalWidth()

            AddGenProductInfoRules(TG)

        Catch ex As Exception
            Portal.Trace.Log(ex, Me)
        Finally
            m_GenProductInfo_IgnoreRefreshData = False
            TG.IgnoreRefresh = False
        End Try

    End Sub

    ''' <summary>
    ''' Overridable hook for the general-info columns.
    ''' </summary>
    Protected Overridable Sub OnAddGenProductInfoColumns(TG As Controls.TreeGrid, Attributes As SortedList)
        AddGenProductInfoColumns(TG, Attributes)
    End Sub

    ''' <summary>
    ''' Adds the object-type picture column and the hidden status column, then one column for each
    ''' attribute with the attribute's current caption.
    ''' </summary>
    Private Sub AddGenProductInfoColumns(TG As Controls.TreeGrid, Attributes As SortedList)
        ' Columns
        TG.Columns.AddAsPicture("ItemAdditional_BOID", "Short", "table_columnheader_objecttype", "", False, "", False)
        TG.Columns.Add("ItemAdditional_Status_Dimension_ID", "", "Medium", "", True)

        ' Attribute
        For Each value In Attributes.Keys
            Dim Att As Attributes.AttributeManager.Attribute = CType(Attributes(value), Attributes.AttributeManager.Attribute)
            Dim caption As String = Att.CurrentCaption

            If Att.BrowseGUID <> "" Then
                TG.Columns.Add(Att.Name, Att.Name, "Medium", caption, False)
            Else
                TG.Columns.Add(Att.Name, "", "Medium", caption, False)
            End If
        Next
    End Sub

    Protected Overridable Sub OnAddGenProductInfoRules(TG As Controls.TreeGrid)
        ' Clears and re-adds the status rule, so repeated rebuilds do not pile up rules.
        ' TranslateValues then resolves the GUID placeholder.
        TG.Rules.Clear()
        TG.Rules.Add(TG.Columns.GetHiddenColumn("ItemAdditional_Status_Dimension_ID"), Controls.TreeGridRules.RuleOperator.Equal, "[{GetItemIDByGUID(b0548d35-3a4f-44a7-a2e0-8280d189774f)}]",,, Drawing.Color.Gray, "", TriState.UseDefault, TriState.True)
        TG.Rules.TranslateValues()
    End Sub

    Private Sub AddGenProductInfoRules(TG As Controls.TreeGrid)
        ' Goes through the overridable hook, so derived classes can replace the general-info
        ' rules.
        OnAddGenProductInfoRules(TG)
    End Sub

#End Region

End Class
End Namespace
