' Customises the forms of product-related business objects: attribute configuration grids, general
' product information, product families, a family picker, a family copy wizard, product variants
' and variant sales accounts. Each class overrides framework hooks such as OnControlEvent,
' OnPropertyChanged, OnCreate and server update events, usually calling the base hook first, then
' reacts to specific control names and event names. Grid menu commands are taken over by setting
' Handled, and some grids disable commands while the item is still unsaved (ID 0).
' GeneralProductInformation carries flags from server item-update events to the later
' update-complete event to choose which grid to refresh.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BusinessSuite.Attributes
Imports OblaTec.BusinessSuite.Catalogs
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Portal
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global

Namespace Products

    ''' <summary>
    ''' Attribute configuration whose rows are stored with ItemAttribute_CustomBit01 = 1;
    ''' ProductVariantAttributesConfiguration is the same flow with the flag at 0, so the two lists
    ''' of one parent item stay apart.
    ''' </summary>
    Public Class GeneralAttributesConfiguration
        Inherits GeneralAttributesConfigurationBase

        ''' <summary>
        ''' Only the NewItem menu command of the TGGeneralAttributes grid is replaced; every other
        ''' control and event keeps the base handling, which has already run.
        ''' </summary>
        Protected Overrides Sub OnControlEvent(sender As OblaTec.BW2Browser.Forms.Control, e As OblaTec.BW2Browser.Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)
            Dim strControlName = sender.Name
            If strControlName = "TGGeneralAttributes" Then
                Dim strEventName = e.Name
                If strEventName = "MenuItem.NewItem" Then
                    ' Marking the event handled stops the grid's default new-row action, because
                    ' the rows are created by BrowseAndCreateItemAttributes instead.
                    e.Handled = True

                    Dim htValues As New Hashtable()
                    ' This flag value goes with the new rows and is the same value the filter
                    ' below checks, so excluding and creating use one flag.
                    htValues("ItemAttribute_CustomBit01") = 1

                    ' Hides attributes the parent already has with flag 1; for parent ID 15 the
                    ' subquery lists attribute IDs from terpItemsAttributes where item is 15 and
                    ' the flag is 1.
                    Dim sqlFilter As String = "(Attribute_ID NOT IN " &
                                              "(SELECT ItemAttribute_Attribute_ID FROM terpItemsAttributes WHERE ItemAttribute_Item_ID = " &
                                              Me.Parent.ID & " AND ItemAttribute_CustomBit01 = 1)) "
                    ' Also keeps only attributes that are unrestricted (NULL) or restricted to the
                    ' business object given by the [{Item_BOID}] token, which is passed on
                    ' unchanged.
                    sqlFilter += " AND (Attribute_AvailableFor_BusinessObject_ID IS NULL OR Attribute_AvailableFor_BusinessObject_ID = [{Item_BOID}])"

                    ' The parent item, the grid, the GUID and the filter are handed to the shared
                    ' base routine, which browses and creates the chosen attributes.
                    BrowseAndCreateItemAttributes(Me.Parent, CType(sender, TreeGrid), "e40702f6-b281-4f91-8d03-0a8442b61b6f", sqlFilter, False, "", False, htValues)
                End If
            End If
        End Sub
    End Class

    Public Class ProductVariantAttributesConfiguration
        Inherits GeneralAttributesConfigurationBase

        Protected Overrides Sub OnControlEvent(sender As OblaTec.BW2Browser.Forms.Control, e As OblaTec.BW2Browser.Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)
            Dim strControlName = sender.Name
            If strControlName = "TGGeneralAttributes" Then
                Dim strEventName = e.Name
                If strEventName = "MenuItem.NewItem" Then
                    e.Handled = True

                    Dim htValues As New Hashtable()
                    ' Flag 0 marks these rows apart from the flag-1 rows made by
                    ' GeneralAttributesConfiguration.
                    htValues("ItemAttribute_CustomBit01") = 0

                    ' Same exclusion as the flag-1 class, but against rows with flag 0, so one
                    ' attribute can sit on the parent once in each list.
                    Dim sqlFilter As String = "(Attribute_ID NOT IN " &
                                              "(SELECT ItemAttribute_Attribute_ID FROM terpItemsAttributes " &
                                              "WHERE ItemAttribute_Item_ID = " & Me.Parent.ID & " AND ItemAttribute_CustomBit01 = 0)) "
                    sqlFilter += " AND (Attribute_AvailableFor_BusinessObject_ID IS NULL OR Attribute_AvailableFor_BusinessObject_ID = [{Item_BOID}])"

                    BrowseAndCreateItemAttributes(Me.Parent, CType(sender, TreeGrid), "e40702f6-b281-4f91-8d03-0a8442b61b6f", sqlFilter, False, "", False, htValues)
                End If
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Shows a product's attribute values in TGGeneralProductInfoValues and keeps that grid and the
    ''' parent's TGRelatedGenProductInfo grid current after server updates.
    ''' </summary>
    Public Class GeneralProductInformation
        Inherits OblaTec.BusinessSuite.BusinessSuiteBase

        ''' <summary>
        ''' Set when a server update touched the attribute configuration object while this form is
        ''' visible; consumed by OnServerEventUpdateComplete to refresh this form's own grid.
        ''' </summary>
        Private m_AttribValsNeedsRefresh As Boolean = False
        ''' <summary>
        ''' Set after this grid reloads or when value or item-attribute objects change; consumed by
        ''' OnServerEventUpdateComplete to refresh the parent's related grid.
        ''' </summary>
        Private m_AttribValsChanged As Boolean = False
        ''' <summary>
        ''' Set after a new value item is created from the grid, so the next data load runs
        ''' CleanAttributeValues once.
        ''' </summary>
        Private m_Created As Boolean = False

        Protected Overrides Sub OnControlEvent(sender As OblaTec.BW2Browser.Forms.Control, e As OblaTec.BW2Browser.Forms.ControlEventArg)

            MyBase.OnControlEvent(sender, e)

            Dim strControlName = sender.Name
            If strControlName = "TGGeneralProductInfoValues" Then

                Dim strEventName = e.Name
                If strEventName = "MenuItem.OpenItem" Then
                    Dim tb = CType(sender, TreeGrid).InnerTable

                    ' Both IDs come from the current grid row; a row whose attribute has no stored
                    ' value yet has AttributeValue_ID 0.
                    Dim lAttributeID As Long = CType(tb.GetValue("Attribute_ID"), Long)
                    Dim lValueID As Long = CType(tb.GetValue("AttributeValue_ID"), Long)
                    ' Only rows without a value are taken over here; a row with a value falls
                    ' through to the grid's normal open action.
                    If lValueID = 0 Then
                        e.Handled = True

                        ' A new value item is created instead of opening a record that does not
                        ' exist, and m_Created makes the next refresh clean the table.
                        Dim bi As BusinessItem = Me.CreateItem("99fc0115-6c27-4814-aa85-a6a510da0922")
                        m_Created = True

                        ' The new value is tied to the row's attribute, to this product and to the
                        ' row's item-attribute link before Init is called.
                        bi.Properties("AttributeValue_Attribute_ID").Value = lAttributeID
                        bi.Properties("AttributeValue_Item_ID").Value = Me.ID
                        bi.Properties("AttributeValue_ItemAttribute_ID").Value = tb.GetValue("ItemAttribute_ID")
                        ' Init receives the row's caption, data type and linked business object
                        ' ID.
                        CType(bi, AttributeValue).Init(CType(tb.GetValue("CurrentCaption"), String),
                                                       CType(tb.GetValue("Attribute_Datatype"), BusinessProperty.BusinessPropertyDataTypeEnum),
                                                       CType(tb.GetValue("Attribute_BO_ID"), Long))
                        bi.Show()

                        Exit Sub
                    End If

                ElseIf TypeOf e Is TreeGrid.QueryMenuItemEnabled Then

                    Dim qm As TreeGrid.QueryMenuItemEnabled = CType(e, TreeGrid.QueryMenuItemEnabled)

                    ' OpenItem is disabled while this product has ID 0, since a new value would
                    ' need a saved product ID.
                    If Me.ID = 0 AndAlso (qm.Key = "OpenItem") Then
                        qm.Handled = True
                        qm.Return = False
                        Exit Sub
                    End If

                ElseIf TypeOf e Is TreeGrid.RefreshingData Then

                    Dim rd As TreeGrid.RefreshingData = CType(e, TreeGrid.RefreshingData)
                    ' The table is prepared here rather than by default handling: cleaned when
                    ' needed, translated, then sorted.
                    rd.Handled = True

                    ' The flag is reset before cleaning, so only the first load after a creation
                    ' is cleaned.
                    If m_Created Then
                        m_Created = False
                        AttributeManager.CleanAttributeValues(rd.Table)
                    End If

                    AttributeManager.TranslateAttributeValues(rd.Table, Me.Portal)

                    ' Adds a numeric ascending sort index on ItemAttribute_SortOrder only if none
                    ' exists on that column, so repeated refreshes don't stack duplicate indexes;
                    ' numeric sorting puts 2 before 10.
                    Dim index As Integer = rd.Table.Columns.Column("ItemAttribute_SortOrder").Index
                    If Not rd.Table.SortIndexes.Exists(index) Then
                        rd.Table.SortIndexes.Add("ItemAttribute_SortOrder", False, OblaTec.BW2Browser.Tools.SortAsDataTypes.asNumber)
                    End If
                    rd.Table.SortIndexes.Sort()

                    ' A reload of this grid also marks the parent's related grid for refresh at
                    ' the next update completion.
                    m_AttribValsChanged = True

                End If

            End If

        End Sub

        Protected Overrides Sub OnServerEventItemUpdated(ItemID As Long, boi As BusinessObjectInfo)

            MyBase.OnServerEventItemUpdated(ItemID, boi)

            ' The GUID is the one the attribute configuration classes pass to
            ' BrowseAndCreateItemAttributes; a change there only matters while this form is shown.
            If Me.Visible AndAlso boi.GUID = "e40702f6-b281-4f91-8d03-0a8442b61b6f" Then
                m_AttribValsNeedsRefresh = True
            ElseIf Me.Parent IsNot Nothing AndAlso Me.Parent.Host IsNot Nothing Then

                Dim bIsAttributeValue As Boolean = boi.GUID = "99fc0115-6c27-4814-aa85-a6a510da0922" 'AttributeValue
                Dim bIsItemsAttributes As Boolean = boi.GUID = "aead1d84-e8ce-41b5-bd91-3c5654471abe" 'ItemsAttributes
                ' Any other update of value or item-attribute objects only sets the parent flag,
                ' and only when a parent form with a host exists.
                If bIsAttributeValue OrElse bIsItemsAttributes Then
                    m_AttribValsChanged = True
                End If
            End If
        End Sub

        Protected Overrides Sub OnServerEventUpdateComplete()
            MyBase.OnServerEventUpdateComplete()

            ' The two branches exclude each other: if this form is visible and needs a refresh,
            ' the parent grid waits and m_AttribValsChanged stays set for a later completion.
            If Me.Visible AndAlso m_AttribValsNeedsRefresh Then
                m_AttribValsNeedsRefresh = False
                CType(Me.Host.Control("TGGeneralProductInfoValues"), TreeGrid).RefreshData()
            ElseIf Me.Parent IsNot Nothing AndAlso Me.Parent.Host IsNot Nothing AndAlso
                                         m_AttribValsChanged Then

                ' The flag is cleared before refreshing, so a failing refresh is not retried on
                ' every completion.
                m_AttribValsChanged = False
                ' Any exception from finding or refreshing the parent's TGRelatedGenProductInfo
                ' control is caught and ignored.
                Try
                    CType(Me.Parent.Host.Control("TGRelatedGenProductInfo"), TreeGrid).RefreshData()
                Catch
                End Try
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Product family form with an attribute value range grid, a delete check, catalog preview
    ''' actions and two ways to copy a family.
    ''' </summary>
    Public Class ProductFamily

        Inherits OblaTec.BusinessSuite.BusinessSuiteBase

        Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)

            Dim strControlName As String = sender.Name
            If strControlName = "TGItemCriterias" Then

                If TypeOf e Is TreeGrid.QueryMenuItemEnabled Then

                    Dim qm As TreeGrid.QueryMenuItemEnabled = CType(e, TreeGrid.QueryMenuItemEnabled)

                    ' New, Open and Delete on the range grid are disabled until the family is
                    ' saved, since ranges are keyed by the family ID.
                    If Me.ID = 0 AndAlso (qm.Key = "NewItem" OrElse qm.Key = "OpenItem" OrElse qm.Key = "DeleteItem") Then
                        qm.Handled = True
                        qm.Return = False
                        Exit Sub
                    End If

                Else
                    Dim strEventName As String = e.Name
                    If strEventName = "MenuItem.NewItem" Then
                        e.Handled = True

                        ' The browse is limited to attributes available for the business object
                        ' whose ID is looked up by GUID at run time.
                        Me.BrowseAndCreateAttributeValueRanges(Me, CType(sender, TreeGrid), "d3832fee-f005-48ff-9230-36a48c6af5d9",
                                                               "Attribute_AvailableFor_BusinessObject_ID = " & Portal.GetItemIDbyGUID("85e8b4b5-64e6-48b3-b2ef-8462f1976c6b"), True, "Attribute_ID", False, Nothing)

                        Return
                    ElseIf TypeOf e Is OblaTec.BW2Browser.Controls.TreeGrid.RefreshingData Then
                        Dim rd = CType(e, OblaTec.BW2Browser.Controls.TreeGrid.RefreshingData)
                        rd.Handled = True

                        ' Range values are translated for display; no cleaning or sorting is done
                        ' here, unlike the product information grid.
                        AttributeManager.TranslateAttributeValuesRanges(rd.Table, Me.Portal)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Runs before a family is deleted; unless deletion is unchecked, it refuses when another
        ''' item uses an attribute this family has ranges for.
        ''' </summary>
        Public Shared Sub OnDeleteItem(ByVal ItemID As Long, ByVal BOI As OblaTec.BW2Browser.Infos.BusinessObjectInfo, ByVal DeleteInfo As OblaTec.BW2Browser.DeleteInfo)
            If Not DeleteInfo.IsDeletingUnchecked Then
                ' Example: family 7 has ranges on attributes 3 and 5 and item 9 has a range on
                ' attribute 5, so the count is 1 and deletion is blocked.
                Dim checkSql As String = "SELECT COUNT(AttributeValueRange_ID) FROM terpAttributesValuesRanges "
                checkSql += " WHERE AttributeValueRange_Attribute_ID IN "
                checkSql += "(SELECT AttributeValueRange_Attribute_ID FROM terpAttributesValuesRanges "
                checkSql += " WHERE AttributeValueRange_Item_ID = " + ItemID.ToString() + ")"
                checkSql += " AND AttributeValueRange_Item_ID <> " + ItemID.ToString()

                Dim count As Integer = CInt(DeleteInfo.Portal.GetSQLValue(checkSql))
                If count > 0 Then
                    ' Throwing stops the delete, with the key FamilyIsUsedInType as the message.
                    Throw New BW2SecurityException("FamilyIsUsedInType")
                End If

                ' The base delete handling runs only after the check has passed, and isn't reached
                ' on the unchecked path.
                ReflectionInfo.InvokeBaseClass()
            End If
        End Sub

        ''' <summary>
        ''' Adds three catalog preview actions, one per dialog type: print, web and CD.
        ''' </summary>
        Public Shared Sub OnAddActionsMenu(ByVal sharedactions As OblaTec.BW2Browser.BusinessObjects.SharedActions, ByVal ItemID As Long, ByVal boi As OblaTec.BW2Browser.Infos.BusinessObjectInfo)
            Catalog.AddCatalogPreview(Catalogs.Export.Dialog.DialogType.Print, sharedactions, ItemID, boi)
            Catalog.AddCatalogPreview(Catalogs.Export.Dialog.DialogType.Web, sharedactions, ItemID, boi)
            Catalog.AddCatalogPreview(Catalogs.Export.Dialog.DialogType.CD, sharedactions, ItemID, boi)
        End Sub

        ''' <summary>
        ''' Copies this family and its attribute value ranges and document links into a new family
        ''' inside one database script, executed and committed at the end.
        ''' </summary>
        <OblaTec.BW2Browser.BusinessObjects.CallableAction(OblaTec.BW2Browser.BusinessObjects.CallableActionMode.None)>
        Public Sub CopyProductFamily()
            Try
                ' The hourglass shown here is ended by the outer Finally, whether the copy
                ' succeeds or fails.
                Me.Application.Hourglass()

                ' Despite its name, this is the current family's ID: it opens the source item and
                ' fills the filters that pick the related rows.
                Dim iDestinationItemID As Long = Me.ID
                Dim lItemBOID As Long = Me.BusinessObject.ID

                ' The suffix holds the localised CopyOf caption and a timestamp, so repeated
                ' copies get distinct codes.
                Dim copyInfo As String = " (" & GetCaptionByKey("CopyOf") & " " & Format(Now, "yyyy.MM.dd HH:mm:ss") & ")"
                Dim NewCodeWithCopyInfo As String = Me.Properties("ProductFamily_Code").Value & copyInfo
                ' If code plus suffix reaches 50 characters, the code is dropped: a 40-character
                ' code with a 25-character suffix becomes three dots followed by the suffix.
                If NewCodeWithCopyInfo.Length >= 50 Then
                    NewCodeWithCopyInfo = "..." & copyInfo
                End If

                ' The GUID and filter arrays are paired by index: entry 0 selects ranges and entry
                ' 1 document links of the current family.
                Dim biGUID As String() = {"62240a1c-6555-49fd-af04-c6ac0e83f25e", "f5ce0de0-7980-4e72-9316-c838aae2f5a0"}
                Dim sFilter As String() = {"AttributeValueRange_Item_ID=" & iDestinationItemID,
                                           "DocumentLink_Item_ID=" & iDestinationItemID}

                Dim dbs As DBScript = Me.Portal.CreateDBScript()

                ' Every later save and import is added to this script, so nothing is written until
                ' Execute, where all transactions are committed.
                dbs.AddBeginTransaction()
                dbs.AddCommitAllTransactionsOnExecute()

                Dim biSource As BusinessItem = Me.OpenItem(iDestinationItemID, lItemBOID, BusinessItem.OpenStyle.OpenReadOnly)

                ' The new item copies every property from the read-only source, then only the code
                ' is replaced before it is saved into the script.
                Dim biDestination As BusinessItem = Me.CreateItem(lItemBOID, Nothing, True)
                biDestination.CopyFrom(biSource)
                biDestination.Properties("ProductFamily_Code").Value = NewCodeWithCopyInfo
                biDestination.SaveAndCloseToDBScript(dbs)

                Dim fs As New IO.MemoryStream
                Dim bw As New IO.BinaryWriter(fs)
                Dim iti As New ItemTranslatorInfo
                ' The translator maps the source ID to the new item's GUID and exports rows as new
                ' items, so imported ranges and links attach to the copy and don't overwrite the
                ' originals.
                iti.AddTranslateIDToGuid(iDestinationItemID, biDestination.GUID)
                iti.ExportAsNewItems = True

                Dim iCount As Integer = 0
                ' The key comparer ignores case; Parent.Item_ID is given to ReplaceSQL when the
                ' filter is expanded.
                Dim params As IDictionary = New Dictionary(Of String, Object)(System.StringComparer.InvariantCultureIgnoreCase)
                params("Parent.Item_ID") = iDestinationItemID
                For x As Integer = 0 To biGUID.GetUpperBound(0)
                    Dim bo As BusinessObjectInfo = Me.Portal.ConfigurationInfo.BusinessObjectInfos(biGUID(x))
                    ' Each block in the stream starts with its business object GUID, letting the
                    ' import loop pick the matching object info for the rows that follow.
                    bw.Write(bo.GUID)
                    Me.Portal.ExportAllItems(bo, bw, biSource.ReplaceSQL(sFilter(x), True, params, True), "", iti)

                    iCount += 1
                Next
                ' The source is closed into the script only after both exports, which still use it
                ' to expand filters.
                biSource.CloseToDBScript(dbs)
                fs.Seek(0, IO.SeekOrigin.Begin)
                Dim br As IO.BinaryReader = New IO.BinaryReader(fs)
                ' Blocks are read back in the order written, and iCount equals the number of GUIDs
                ' exported, so every block is imported once.
                For x As Integer = 0 To iCount - 1
                    Dim s As String = br.ReadString()
                    Dim bo As BusinessObjectInfo = Me.Portal.ConfigurationInfo.BusinessObjectInfos(s)
                    Me.Portal.ImportTable(br, dbs, False, bo, True, BusinessObjectInfo.ExportDataStyle.Synchronize, iti)
                Next

                ' References the import could not resolve are kept in the script under
                ' ImportResolveLater; they are resolved only when that entry exists.
                Dim i As ArrayList = CType(dbs("ImportResolveLater"), ArrayList)
                If i IsNot Nothing Then
                    ResolveStruct.Resolve(Me.Portal, dbs, i)
                End If

                br.Close()
                bw.Close()

                ' Running the script writes the new family, its ranges and links together.
                dbs.Execute()

            Catch ex As Exception
                ' The hourglass is ended so the message box can be used, then shown again so the
                ' outer Finally's EndHourglass keeps the calls paired.
                Try
                    Me.Application.EndHourglass()
                    Me.MsgBox(ex.Message)
                Finally
                    Me.Application.Hourglass()
                End Try
            Finally
                Me.Application.EndHourglass()
            End Try
        End Sub

        ''' <summary>
        ''' Opens the copy wizard item, passing the current family's ID and business object ID
        ''' through runtime properties that the wizard reads.
        ''' </summary>
        <OblaTec.BW2Browser.BusinessObjects.CallableAction(OblaTec.BW2Browser.BusinessObjects.CallableActionMode.None)>
        Public Sub CopyProductFamilyWizard()
            Dim cpi As BusinessItem = Me.CreateItem("028715fc-c55a-47b3-ac4c-f12bcd7e37b2")

            cpi.Properties("Runtime_Item_ID").Value = Me.ID
            cpi.Properties("Runtime_Item_BOID").Value = Me.BusinessObject.ID

            cpi.Show()
        End Sub
    End Class

    ''' <summary>
    ''' Picker dialog listing families in TGFamilies; the chosen value is read from the Value
    ''' property.
    ''' </summary>
    Public Class ProductFamilyBrowse
        Inherits OblaTec.BW2Browser.BusinessObjects.CustomBrowseItem

        ''' <summary>
        ''' Events from TGFamilies are handled here without calling the base; all other controls get
        ''' base handling only.
        ''' </summary>
        Protected Overrides Sub OnControlEvent(sender As OblaTec.BW2Browser.Forms.Control, e As OblaTec.BW2Browser.Forms.ControlEventArg)
            Dim strControlName As String = sender.Name
            If strControlName = "TGFamilies" Then
                Dim tb As Table = CType(sender, TreeGrid).InnerTable
                Dim strEventName As String = e.Name
                If strEventName = "SelectRow" Then
                    ' Column 0 of the current row is stored as the selected value; a double-click
                    ' stores the same and also sets Button.
                    Me.Properties("Value").Value = tb.GetValue(tb.CurrentRowIndex, 0)
                ElseIf TypeOf e Is OblaTec.BW2Browser.Controls.TreeGrid.DoubleClickRow Then
                    Me.Properties("Value").Value = tb.GetValue(tb.CurrentRowIndex, 0)
                    Me.Properties("Button").Value = 1 ' We must close this dialog as OK
                End If
            Else
                MyBase.OnControlEvent(sender, e)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Copy wizard for product families; three checkbox properties choose which related items
    ''' CopyItem copies along with the family.
    ''' </summary>
    Public Class CopyProductFamilyWizard
        Inherits CopyWizardBase

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            ' The properties are added before their defaults are set below: attributes are copied
            ' by default, variant relations and documents are not.
            Me.Properties.Add("Runtime_CopyAttributes", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal)
            Me.Properties.Add("Runtime_CopyVariantsRelations", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal)
            Me.Properties.Add("Runtime_CopyDocuments", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal)

            Me.Properties("Runtime_CopyAttributes").Value = True
            Me.Properties("Runtime_CopyVariantsRelations").Value = False
            Me.Properties("Runtime_CopyDocuments").Value = False
        End Sub

        Protected Overrides Sub OnCopyItem()
            Dim strNewCode As String = CStr(Me.Properties("Runtime_Item_Code").Value)
            ' Single quotes in the new code are doubled before the lookup, so O'Neil is searched
            ' as O''Neil.
            Dim bCodeExists As Boolean = Me.GetTable("SELECT ProductFamily_ID, ProductFamily_BOID FROM terpProductsFamilies WHERE ProductFamily_Code='" & Replace(strNewCode, "'", "''") & "'").RowCount > 0
            ' An existing code stops the copy after showing the message, so codes stay distinct.
            If bCodeExists Then
                Me.MsgBox("ProductFamilyNoExists", "Prime")
                Exit Sub
            End If

            ' The source family ID comes from the property CopyProductFamilyWizard set when it
            ' opened this item.
            Dim lSourceID As Long = CLng(Me.Properties("Runtime_Item_ID").Value)

            ' Each checkbox property picks which related items CopyItem copies. The filters select
            ' those related items by the source family ID. The variant relations have no business
            ' object GUID here, so CopyItem logs and skips that entry.
            Dim sCopiableProps As String() = New String() {"Runtime_CopyAttributes", "Runtime_CopyVariantsRelations", "Runtime_CopyDocuments"}
            Dim sCopiableItemGUIDs As String() = New String() {"62240a1c-6555-49fd-af04-c6ac0e83f25e", "", "f5ce0de0-7980-4e72-9316-c838aae2f5a0"}
            Dim sCopiableItemFilters As String() = New String() {"AttributeValueRange_Item_ID=" & lSourceID,
                                                                 "ItemRelation_Second_Item_ID = " & lSourceID,
                                                                 "DocumentLink_Item_ID=" & lSourceID}

            ' The new code is written to ProductFamily_Code on the copy, and the three arrays line
            ' up by index with the checkboxes.
            CopyItem("ProductFamily_Code", strNewCode, sCopiableProps, sCopiableItemGUIDs, sCopiableItemFilters)
        End Sub

    End Class

    ''' <summary>
    ''' Product form variant where the base unit drives the sales and purchase units, with shared
    ''' price factor actions and read-only protection rules.
    ''' </summary>
    Public Class ProductProductvariant
        Inherits ProductBase

        Protected Overrides Sub OnPropertyChanged(sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)
            ' Changing the base unit overwrites both the sales and purchase unit with the same
            ' value.
            If sender.Name = "Product_Unit_ID" Then
                Me.Properties("Product_Sales_Unit_ID").ManagedValue = sender.Value
                Me.Properties("Product_Purchase_Unit_ID").ManagedValue = sender.Value
            End If
        End Sub

        ''' <summary>
        ''' The shared action hands the overhead factor column name to ChangePriceFactors;
        ''' ChangeProfitFactor does the same with the profit factor column.
        ''' </summary>
        <OblaTec.BW2Browser.BusinessObjects.CallableAction(OblaTec.BW2Browser.BusinessObjects.CallableActionMode.SharedAction)>
        Public Shared Sub ChangeOverheadFactor(aci As OblaTec.BW2Browser.BusinessObjects.ActionCallerInfo)
            ChangePriceFactors.ChangeAFactor(aci, "ProductVariantCalculatedPrice_OverheadFactor")
        End Sub

        <OblaTec.BW2Browser.BusinessObjects.CallableAction(OblaTec.BW2Browser.BusinessObjects.CallableActionMode.SharedAction)>
        Public Shared Sub ChangeProfitFactor(aci As OblaTec.BW2Browser.BusinessObjects.ActionCallerInfo)
            ChangePriceFactors.ChangeAFactor(aci, "ProductVariantCalculatedPrice_ProfitFactor")
        End Sub

        ''' <summary>
        ''' Item security for this object is resolved against terpProducts with the Product column
        ''' prefix, returned through the ByRef parameters.
        ''' </summary>
        Public Shared Shadows Sub GetItemSecurity(ByRef tableName As String, ByRef columnNamePrefix As String)
            tableName = "terpProducts"
            columnNamePrefix = "Product"
        End Sub

        Protected Overrides Sub OnControlEvent(sender As OblaTec.BW2Browser.Forms.Control, e As OblaTec.BW2Browser.Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)
            ' The ImageDocuments container keeps the level it was given; every other container of
            ' a read-only item is lowered to Read unless it is at FullProtection.
            If e.Name = "CheckContainerVisibility" Then
                If e.StringArgument("ContainerName") = "ImageDocuments" Then
                    'Just exit
                Else
                    If Me.ReadOnly AndAlso e.Argument("ProtectionLevel") <> OblaTec.BW2Browser.Forms.RoleProtector.ProtectionLevel.FullProtection Then
                        e.Argument("ProtectionLevel") = OblaTec.BW2Browser.Forms.RoleProtector.ProtectionLevel.Read
                    End If
                End If
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Variant form that shows the parent product's units when its business object has no own unit
    ''' properties.
    ''' </summary>
    Public Class ProductVariant
        Inherits ProductBase

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            Dim boi = Me.BusinessObject
            ' The three unit properties are added read-only only when the business object lacks
            ' Product_Sales_Unit_ID, matching the checks in OnOpenItemInternal and OnAfterOpen.
            If Not boi.PropertyInfos.KeyExists("Product_Sales_Unit_ID") Then
                'puede ser desde que se copien los datos del producto.
                Me.Properties.Add("Product_Unit_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal).ReadOnly = True
                Me.Properties.Add("Product_Sales_Unit_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal).ReadOnly = True
                Me.Properties.Add("Product_Purchase_Unit_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal).ReadOnly = True
                ' A new variant with a parent holding Product_Unit_ID takes the parent's three
                ' units; the other two are read without checking they exist on the parent.
                If Me.ID = 0 AndAlso Me.Parent IsNot Nothing AndAlso Me.Parent.Properties.Exists("Product_Unit_ID") Then
                    Me.Properties("Product_Unit_ID").ManagedValue = CLng(Me.Parent.Properties("Product_Unit_ID").Value)
                    Me.Properties("Product_Sales_Unit_ID").ManagedValue = CLng(Me.Parent.Properties("Product_Sales_Unit_ID").Value)
                    Me.Properties("Product_Purchase_Unit_ID").ManagedValue = CLng(Me.Parent.Properties("Product_Purchase_Unit_ID").Value)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Runs while the open script is built; the extra select must be added here for OnAfterOpen
        ''' to read it.
        ''' </summary>
        Public Shared Shadows Sub OnOpenItemInternal(ItemID As Long, boi As BusinessObjectInfo, dbs As DBScript)

            ' The result set is keyed by item ID plus _Product, so variant 42 reads its units from
            ' 42_Product.
            If Not boi.PropertyInfos.KeyExists("Product_Sales_Unit_ID") Then
                'puede ser desde que se copien los datos del producto.
                dbs.AddSelect(ItemID & "_Product", boi.Portal.Application.StartItem.ReplaceSQL("SELECT Product_Unit_ID, Product_Sales_Unit_ID, Product_Purchase_Unit_ID FROM terpProducts INNER JOIN terpProductsVariants ON ProductVariant_Product_ID=Product_ID WHERE ProductVariant_ID=" & ItemID))

            End If

            ' The base open logic runs after the extra select has been added.
            ReflectionInfo.InvokeBaseClass()
        End Sub


        Protected Overrides Sub OnAfterOpen(rs As ResultSet)
            MyBase.OnAfterOpen(rs)

            ' Fills the units from the select added in OnOpenItemInternal, under the same
            ' condition, so the key is only read when it was added.
            If Not Me.BusinessObject.PropertyInfos.KeyExists("Product_Sales_Unit_ID") Then
                Me.Properties("Product_Unit_ID").ManagedValue = CLng(rs.GetValue(ID & "_Product", "Product_Unit_ID"))
                Me.Properties("Product_Sales_Unit_ID").ManagedValue = CLng(rs.GetValue(ID & "_Product", "Product_Sales_Unit_ID"))
                Me.Properties("Product_Purchase_Unit_ID").ManagedValue = CLng(rs.GetValue(ID & "_Product", "Product_Purchase_Unit_ID"))
            End If
        End Sub

        <OblaTec.BW2Browser.BusinessObjects.CallableAction(OblaTec.BW2Browser.BusinessObjects.CallableActionMode.SharedAction)>
        Public Shared Sub ChangeOverheadFactor(aci As OblaTec.BW2Browser.BusinessObjects.ActionCallerInfo)
            ChangePriceFactors.ChangeAFactor(aci, "ProductVariantCalculatedPrice_OverheadFactor")
        End Sub

        <OblaTec.BW2Browser.BusinessObjects.CallableAction(OblaTec.BW2Browser.BusinessObjects.CallableActionMode.SharedAction)>
        Public Shared Sub ChangeProfitFactor(aci As OblaTec.BW2Browser.BusinessObjects.ActionCallerInfo)
            ChangePriceFactors.ChangeAFactor(aci, "ProductVariantCalculatedPrice_ProfitFactor")
        End Sub

    End Class

    ''' <summary>
    ''' Sales account row of a product variant that takes its currency from the chosen account.
    ''' </summary>
    Public Class ProductVariantAccount_Sales
        Inherits OblaTec.BusinessSuite.BusinessSuiteBase

        Protected Overrides Sub OnPropertyChanged(ByVal sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, ByVal OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)
            Select Case sender.Name
                Case "ProductVariantAccount_Account_ID"
                    ' The account's sales currency is looked up by the new account ID.
                    Dim CurrencyID As Long = CLng(Me.GetSQLValue("SELECT Account_Sales_Currency_ID FROM terpAccounts WHERE Account_ID=" & CType(sender.Value, Long)))
                    ' A currency of 0 leaves the current price currency unchanged.
                    If CurrencyID <> 0 Then
                        Me.Properties("ProductVariantPrize_Sales_Currency_ID").Value = CurrencyID
                    End If
            End Select
        End Sub
    End Class


End Namespace
