' Models one node of a catalog structure, whose kind (grouping, product, variant, empty page,
' product family or custom) comes from a type dimension item mapped through fixed GUIDs. Changing
' the type property resets the lookup target of CatalogStructure_Item_ID and the captions;
' OnSyncUIState then enables or hides input controls to match. On save, grouping and empty-page
' nodes point at themselves, product family nodes add one child product node per related product,
' and an expanded hierarchy table is kept in step with parent changes. Callable actions open the
' referenced item, run catalog exports or previews from this node, or rebuild the expanded
' hierarchy.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BusinessSuite.Catalogs.Export
Imports OblaTec.BusinessSuite.Catalogs.Export.Dialog
Imports OblaTec.BusinessSuite.Catalogs.Export.Content

Namespace Catalogs
Public Class CatalogElement
    Inherits BusinessSuiteBase

	Public Enum Type
		Grouping
		Product
		ProductVariant
		EmptyPage
		Custom
		ProductFamily
	End Enum

    ''' <summary>
    ''' Maps a type dimension GUID to the enum. Any string not in the list falls to Custom, and so
    ''' does any exception, so callers always get a value.
    ''' </summary>
    Public Shared Function GetElementType(ByVal GUID As String) As Type
		Try
            Select Case GUID
				Case "e06db0d3-85ec-4f38-b758-566310c7b86f" : Return Type.Grouping
				Case "c5c6abeb-ee5a-4558-993c-880ebe346310" : Return Type.Product
                Case "e1c09729-1fbb-446c-a12e-7f293b74c4a7" : Return Type.ProductVariant
                Case "1c37e286-04a8-4619-9c88-538ce173cf6d" : Return Type.EmptyPage
                Case "82f9ee2c-1e1a-48be-b6d5-3102950a2299" : Return Type.ProductFamily
                Case Else : Return Type.Custom
			End Select
		Catch
			Return Type.Custom
		End Try
	End Function

    ''' <summary>
    ''' Inverse of GetElementType for the five fixed kinds. Custom has no GUID and returns Nothing.
    ''' </summary>
    Public Shared Function GetElementTypeGUID(ByVal Type As Type) As String
        Select Case Type
            Case CatalogElement.Type.Grouping : Return "e06db0d3-85ec-4f38-b758-566310c7b86f"
            Case CatalogElement.Type.Product : Return "c5c6abeb-ee5a-4558-993c-880ebe346310"
            Case CatalogElement.Type.ProductVariant : Return "e1c09729-1fbb-446c-a12e-7f293b74c4a7"
            Case CatalogElement.Type.EmptyPage : Return "1c37e286-04a8-4619-9c88-538ce173cf6d"
            Case CatalogElement.Type.ProductFamily : Return "82f9ee2c-1e1a-48be-b6d5-3102950a2299"
        End Select
        Return Nothing
    End Function

	Protected Overrides Sub OnCreate()
		MyBase.OnCreate()
        ' Passes False so that opening an item sets the lookup target without clearing stored
        ' values.
        SetItemBrowseGUID(False)
		' Only unsaved items get their captions set here.
		If ID = 0 Then SetCaption()
    End Sub

    ''' <summary>
    ''' Shared hook run on deletion. Removal of the expanded hierarchy rows is queued on the
    ''' delete's additional script, so it runs with the delete itself.
    ''' </summary>
    Public Shared Sub OnDeleteItem(ItemID As Long, BOI As OblaTec.BW2Browser.Infos.BusinessObjectInfo, DeleteInfo As OblaTec.BW2Browser.DeleteInfo)
		If HierarchicalTableTool.HasExpandedHierarchy(DeleteInfo.Portal, BOI.GUID) Then HierarchicalTableTool.RemoveExpandedHierarchy(DeleteInfo.AdditionalDBScript, ItemID)
	End Sub

    Protected Overrides Sub OnSaveInternal(ByVal dbs As DBScript, ByVal propertyResolver As Hashtable)
		MyBase.OnSaveInternal(dbs, propertyResolver)
		' The kind is read from the saved type dimension ID. It goes through the item GUID and
		' then GetElementType, the same path used by the UI methods.
		Dim elementType As CatalogElement.Type = GetElementType(Portal.GetItemGUIDbyID(CType(Properties("CatalogStructure_ItemType_Dimension_ID").Value, Long)))
		Select Case elementType
            Case Type.Grouping, Type.EmptyPage
                ' A new node has no ID yet, so the resolver string stands for the ID assigned at
                ' execution and sets CatalogStructure_Item_ID equal to the row's own
                ' CatalogStructure_ID.
                If ID = 0 Then
                    Dim r As String = ResolveID.GetResolverString(dbs, GUID)
                    dbs.AddSQL("UPDATE terpCatalogsStructures SET CatalogStructure_Item_ID = " & r & " WHERE CatalogStructure_ID = " & r)
                End If

            Case Type.ProductFamily
                Dim cpd As Long = CType(Properties("CatalogStructure_Item_ID").Value, Long)
                If cpd <> 0 Then
                    ' Child product nodes are added only when the family is first set on a new
                    ' node or changes later. Re-saving without a change adds nothing.
                    If ID = 0 OrElse Properties("CatalogStructure_Item_ID").HasChanged Then AddProductFamilyProducts(dbs, cpd)

                End If
        End Select

		' Manage expanded catalog hierarchy table tooling
		If HierarchicalTableTool.HasExpandedHierarchy(dbs.Portal, BusinessObject.GUID) Then
			' New rows get default expanded entries under the current parent value, keyed by a
			' ResolveID because the ID is not known yet.
			If ID = 0 Then

				' Create default entries in the expanded tables
				HierarchicalTableTool.AddExpandedHierarchy(dbs, Properties("CatalogStructure_Parent_CatalogStructure_ID").Value, New OblaTec.BW2Browser.BusinessObjects.ResolveID(UniqueId))

			Else
				' Existing rows only touch the expanded table when the parent actually changed.
				If Properties("CatalogStructure_Parent_CatalogStructure_ID").HasChanged Then

					' Update them with the interface value
					HierarchicalTableTool.ChangeExpandedHierarchyParents(dbs, CType(Properties("CatalogStructure_Parent_CatalogStructure_ID").Value, Long), ID)

				End If
			End If
		End If
	End Sub

	Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
		MyBase.OnPropertyChanged(sender, OldValue)
        Select Case sender.Name
			Case "CatalogStructure_ItemType_Dimension_ID"
				' Passes True: a real type change clears the dependent properties, unlike the call
				' in OnCreate.
				SetItemBrowseGUID(True)
                SetCaption()

        End Select
    End Sub

	Protected Overrides Sub OnSyncUIState(ByVal reason As BusinessProperty)
		MyBase.OnSyncUIState(reason)
		' A Nothing reason means a full sync, so the controls are also set when the form is first
		' shown.
		If reason Is Nothing OrElse reason.Name = "CatalogStructure_ItemType_Dimension_ID" Then
			Dim CatalogElementType As Type = GetElementType(Portal.GetItemGUIDbyID(CType(Properties("CatalogStructure_ItemType_Dimension_ID").Value, Long)))
			Host.Container("ContainerGrouping").Visible = CatalogElementType = Type.Grouping
			' The item lookup is usable only for kinds that reference something: Grouping,
			' Product, ProductVariant and ProductFamily.
			Host.Control("InputItemBrowse").Enabled = CatalogElementType <> Type.Custom AndAlso CatalogElementType <> Type.EmptyPage
			Host.Control("InputTemplate").Enabled = CatalogElementType <> Type.EmptyPage
			Host.Control("InputCDTemplate").Enabled = CatalogElementType <> Type.EmptyPage
			Host.Control("InputWebTemplate").Enabled = CatalogElementType <> Type.EmptyPage
		End If
	End Sub

    ''' <summary>
    ''' Adds property-change actions for the skip and ignore flags to the existing "propertychange"
    ''' menu. If that menu key is absent, nothing is added.
    ''' </summary>
    Public Shared Sub OnAddActionsMenu(ByVal sharedactions As SharedActions, ByVal ItemID As Long, ByVal boi As BusinessObjectInfo)
        If sharedactions.MenuItem.KeyExists("propertychange") Then
            Dim PropertyChangeActionsItem As MenuItem = sharedactions.MenuItem.Item("propertychange")
            sharedactions.AddPropertyChangeActions(PropertyChangeActionsItem, ItemID, boi, {
                                                    New PropertyChangeActionInfo("CatalogStructure_SkipEntry", False),
                                                    New PropertyChangeActionInfo(),
                                                    New PropertyChangeActionInfo("CatalogStructure_IgnorePrint", False),
                                                    New PropertyChangeActionInfo("CatalogStructure_IgnoreCd", False),
                                                    New PropertyChangeActionInfo("CatalogStructure_IgnoreWeb", False)})
        End If
    End Sub
#Region "Set start properties"
    ''' <summary>
    ''' Change data to default after changing the document type
    ''' </summary>
    ''' <remarks></remarks>
	Private Sub InitProperties()
		' Clears the referenced item, the export template and the page, so that values from the
		' previous type don't survive a type change.
		Properties("CatalogStructure_Item_ID").Value = 0
		Properties("CatalogStructure_ExportTemplate_Dimension_ID").Value = 0
        Properties("CatalogStructure_Page").Value = ""
    End Sub
#End Region

#Region "Filter browse for related objects"
    ''' <summary>
    ''' Anpassung der Lookup Browse abhängig vom Business Object
    ''' </summary>
    ''' <param name="InitProperties"></param>
    ''' <remarks></remarks>
    Private Sub SetItemBrowseGUID(ByVal InitProperties As Boolean)
        ' Lookup targets for CatalogStructure_Item_ID, one for each kind that references another
        ' business object.
        Const VariantGUID As String = "0490015d-86a2-4c5a-9d60-f784e0a560e8"
        Const ProductGUID As String = "a91394fa-4495-4c0a-9f1b-fbd334ddeefe"
        Const ProductFamilyGUID As String = "3189f62e-c96d-4582-926f-d2883b97ed41"

        ' Saving old BrowseGUID
		Dim BrowseGUID As String = Properties("CatalogStructure_Item_ID").BrowseGUID
        ' Every branch below compares against the previous BrowseGUID, so properties are reset
        ' only when the lookup target really changes. Switching Grouping to EmptyPage keeps "" and
        ' resets nothing, while switching Product to ProductVariant swaps the GUID and resets.
        ' Custom has no case and keeps whatever target it had.
        Dim CatalogElementType As Type = GetElementType(Portal.GetItemGUIDbyID(CType(Properties("CatalogStructure_ItemType_Dimension_ID").Value, Long)))
		Select Case CatalogElementType
            Case CatalogElement.Type.Grouping, Type.EmptyPage
                If BrowseGUID <> "" Then
                    Properties("CatalogStructure_Item_ID").BrowseGUID = ""
                    If InitProperties Then
                        Call Me.InitProperties()
                        ' Grouping and empty-page nodes reference themselves. For an unsaved item
                        ' this is 0 until OnSaveInternal writes the real ID.
                        Me.Properties("CatalogStructure_Item_ID").Value = ID
                    End If
                End If
  
			Case Type.Product
				If BrowseGUID <> ProductGUID Then
					Properties("CatalogStructure_Item_ID").BrowseGUID = ProductGUID
                    If InitProperties Then Call Me.InitProperties()
				End If
			Case Type.ProductVariant
				If BrowseGUID <> VariantGUID Then
					Properties("CatalogStructure_Item_ID").BrowseGUID = VariantGUID
                    If InitProperties Then Call Me.InitProperties()
                End If
            Case Type.ProductFamily
                If BrowseGUID <> ProductFamilyGUID Then
                    Properties("CatalogStructure_Item_ID").BrowseGUID = ProductFamilyGUID
                    If InitProperties Then Call Me.InitProperties()
                End If
        End Select
	End Sub
#End Region

    ''' <summary>
    ''' Übername der Catalog Name für den Text Block Eintrag
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetCaption()
        Try
            ' Empty pages take all five captions from the "EmptyPage" translation. Every other
            ' kind gets Dimension_Code and the captions blanked. Any failure is swallowed and
            ' leaves the properties as they were.
            If GetElementType(Portal.GetItemGUIDbyID(CType(Properties("CatalogStructure_ItemType_Dimension_ID").Value, Long))) = Type.EmptyPage Then
                Dim ri As TranslationCache.TranslationCacheItem = Portal.Translation("EmptyPage", BusinessSolution.GUID)
                Properties("Caption_Caption01").Value = ri.Caption(0)
                Properties("Caption_Caption02").Value = ri.Caption(1)
                Properties("Caption_Caption03").Value = ri.Caption(2)
                Properties("Caption_Caption04").Value = ri.Caption(3)
                Properties("Caption_Caption05").Value = ri.Caption(4)
            Else
                Properties("Dimension_Code").Value = ""
                Properties("Caption_Caption01").Value = ""
                Properties("Caption_Caption02").Value = ""
                Properties("Caption_Caption03").Value = ""
                Properties("Caption_Caption04").Value = ""
                Properties("Caption_Caption05").Value = ""
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Show related item
    ''' </summary>
    ''' <remarks></remarks>
    <CallableAction()>
    Public Overridable Sub ShowRelatedItem()
        ' Declared outside the Try so that the Catch can close a window that was opened but failed
        ' to show.
        Dim BItem As BusinessItem = Nothing
        Try
            Application.Hourglass()
            BItem = OpenItem(CType(Properties("CatalogStructure_Item_ID").Value, Long))
            BItem.Show()
        Catch ex As Exception
            Trace(ex)
            Try
                If BItem IsNot Nothing Then
                    BItem.Close()
                    BItem = Nothing
                End If
            Catch
            End Try
        Finally
            ' Ends the hourglass in Finally, so it is cleared on both success and failure.
            Application.EndHourglass()
        End Try
    End Sub

    ''' <summary>
    ''' Print catalog for print.
    ''' </summary>
    ''' <remarks></remarks>
    <CallableAction()>
    Public Overridable Sub PrintCatalogItem()
        ' The export and preview actions below all start from this node. Print export and print
        ' preview differ only in the final Boolean.
        ExportEngine.ExportCatalog(Me, ExportEngine.ExportType.Print, DialogBase.Range.FromCurrent, True)
    End Sub

    ''' <summary>
    ''' Export catalog for web.
    ''' </summary>
    ''' <remarks></remarks>
    <CallableAction()>
    Public Overridable Sub ExportCatalogItemForWeb()
        ExportEngine.ExportCatalog(Me, ExportEngine.ExportType.Web, DialogBase.Range.FromCurrent, True)
    End Sub

    ''' <summary>
    ''' Export catalog for CD.
    ''' </summary>
    ''' <remarks></remarks>
    <CallableAction()>
    Public Overridable Sub ExportCatalogItemForCD()
        ExportEngine.ExportCatalog(Me, ExportEngine.ExportType.CD, DialogBase.Range.FromCurrent, True)
    End Sub

    ''' <summary>
    ''' Show preview for print catalog.
    ''' </summary>
    ''' <remarks></remarks>
    <CallableAction()>
    Public Overridable Sub ShowPrintPreview()
        ExportEngine.ExportCatalog(Me, ExportEngine.ExportType.Print, DialogBase.Range.FromCurrent, False)
    End Sub

    ''' <summary>
    ''' Show preview for web catalog.
    ''' </summary>
    ''' <remarks></remarks>
    <CallableAction()>
    Public Sub ShowWebPreview()
        ' Needs a saved ID. Nothing opens unless the catalog has both a URL and a name in the URL.
        ' The address is URL & "/Print.aspx?Catalog=" & name & "&Preview=1&ID=" & ID. For example,
        ' ID 42 gives a query ending in ID=42.
        If ID <> 0 Then
            Dim CatalogID As Long = CType(Properties("CatalogStructure_Catalog_ID").Value, Long)
            Dim URL As String = Portal.Cache.GetItemText(CatalogID, "[{Catalog_URL}]")
            Dim NameInURL As String = Portal.Cache.GetItemText(CatalogID, "[{Catalog_NameInURL}]")
            If URL <> "" AndAlso NameInURL <> "" Then
                System.Diagnostics.Process.Start(URL & "/Print.aspx?Catalog=" & NameInURL & "&Preview=1&ID=" & ID)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copy common properties from current item to new(another) item
    ''' </summary>
    ''' <param name="ToBItem">Created new item</param>
    ''' <param name="Type">Copy type</param>
    ''' <remarks>Overriden in inheritance classes</remarks>
	Public Overridable Sub CopyTo(ByVal ToBItem As BusinessItem, ByVal Type As Type, ByVal NewItemID As Long)
		' Copies all common properties first, then overrides only the item reference according to
		' the node kind.
		ToBItem.CopyFrom(Me)
		Select Case Type
			Case CatalogElement.Type.Grouping, CatalogElement.Type.EmptyPage
                ' A ResolveID on the target's own UniqueId makes the copy reference itself once
                ' saved, matching what OnSaveInternal does for new grouping and empty-page nodes.
                ToBItem.Properties("CatalogStructure_Item_ID").Value = New ResolveID(ToBItem.UniqueId)

			Case CatalogElement.Type.Product, CatalogElement.Type.ProductVariant, CatalogElement.Type.ProductFamily
                ToBItem.Properties("CatalogStructure_Item_ID").Value = NewItemID

            Case CatalogElement.Type.Custom
                ToBItem.Properties("CatalogStructure_Item_ID").Value = NewItemID

        End Select
	End Sub

    ''' <summary>
    ''' Finds each distinct product that has a variant related to the family. COALESCE lets a row
    ''' with no ProductVariant_Product_ID match on its own ProductVariant_ID. One child catalog node
    ''' is created per product.
    ''' </summary>
    Private Sub AddProductFamilyProducts(ByVal DBS As DBScript, ByVal ProductFamilyID As Long)
        Dim DT As Tools.Table = GetTable("SELECT DISTINCT Product_ID " &
                                         "FROM terpProducts INNER JOIN terpProductsVariants ON Product_ID = COALESCE(ProductVariant_Product_ID, ProductVariant_ID) INNER JOIN " &
                                         "terpItemsRelations ON ItemRelation_First_Item_ID = ProductVariant_ID " &
                                         "WHERE ItemRelation_Second_Item_ID = " & ProductFamilyID)
        For I As Integer = 0 To DT.RowCount - 1
            Dim ProductID As Long = CLng(DT.GetValue(I, 0))
            ' The same business object GUID is queried by CreateExpandedHierarchy.
            Dim BItem As BusinessItem = CreateItem("b1bc2324-b6fc-4441-a733-a675857d2b3f", True)


            ' Default item properties
            BItem.Properties("CatalogStructure_Catalog_ID").Value = Me.Properties("CatalogStructure_Catalog_ID").Value
            ' Every generated child gets the same order, one above this node's own NodeOrder.
            BItem.Properties("CatalogStructure_NodeOrder").Value = CType(Properties("CatalogStructure_NodeOrder").Value, Decimal) + Decimal.One
            ' The child kind is stored as the dimension item ID found through the Product GUID, so
            ' GetElementType will read it back as Product.
            BItem.Properties("CatalogStructure_ItemType_Dimension_ID").Value = Portal.GetItemIDbyGUID(CatalogElement.GetElementTypeGUID(Type.Product))
            BItem.Properties("CatalogStructure_Item_ID").Value = ProductID
            BItem.Properties("CatalogStructure_ExportTemplate_Dimension_ID").Value = 0
            BItem.Properties("CatalogStructure_Page").Value = ""

            ' Structure parent reference
            Dim ParentPath As String = CStr(Properties("CatalogStructure_ParentPath").Value)
            ' For an unsaved parent, the child's parent is a ResolveID, and its ParentPath is
            ' written by SQL after the save. For a saved parent, the path is built here. A parent
            ' path "3;7" with ID 12 gives "3;7;12", and an empty path gives "12".
            If ID = 0 Then
                BItem.Properties("CatalogStructure_Parent_CatalogStructure_ID").Value = New ResolveID(UniqueId)
            Else
                BItem.Properties("CatalogStructure_Parent_CatalogStructure_ID").Value = ID
                If ParentPath <> "" Then ParentPath &= ";" & ID Else ParentPath = CStr(ID)
                BItem.Properties("CatalogStructure_ParentPath").Value = ParentPath
            End If
            ' The child is saved into the same script as this node. Its inserts run in the same
            ' execution, and the follow-up UPDATE can resolve its GUID.
            BItem.SaveAndCloseToDBScript(DBS, False)

            ' The UPDATE fills in the child's path after the parent ID is known. The path is
            ' either the parent's resolved ID alone or the parent path plus ";" and that ID, with
            ' single quotes in the path doubled for the SQL literal.
            If ID = 0 Then
                If ParentPath = "" Then
                    DBS.AddSQL("UPDATE terpCatalogsStructures SET CatalogStructure_ParentPath='" & ResolveID.GetResolverString(DBS, GUID) & "' WHERE CatalogStructure_ID=" & ResolveID.GetResolverString(DBS, BItem.GUID))
                Else
                    DBS.AddSQL("UPDATE terpCatalogsStructures SET CatalogStructure_ParentPath='" & Replace(ParentPath, "'", "''") & ";" & ResolveID.GetResolverString(DBS, GUID) & "' WHERE CatalogStructure_ID=" & ResolveID.GetResolverString(DBS, BItem.GUID))
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Create expanded hierarchy for children of this element
    ''' </summary>
    ''' <remarks></remarks>
    <CallableAction()>
    Sub CreateExpandedHierarchy()
        ' Runs in its own script, outside any item save. The transaction is committed when Execute
        ' runs, and the script is disposed even on failure, so an exception before Execute sends
        ' nothing.
        Dim dbs As DBScript = Portal.CreateDBScript()
        Try
            dbs.AddBeginTransaction()
            dbs.AddCommitAllTransactionsOnExecute()

            ' Selects every structure row whose BOID matches the business object GUID, across all
            ' catalogs.
            Dim dt As Table = GetTable("SELECT * FROM terpCatalogsStructures WHERE CatalogStructure_BOID=(SELECT Item_ID FROM tbw2Items WHERE Item_GUID='b1bc2324-b6fc-4441-a733-a675857d2b3f')")

            ' The tool is given the ID, parent ID and order column names that it uses to build the
            ' expanded rows, which are queued into dbs.
            Dim tool As New HierarchicalTableTool(Portal, dt, "CatalogStructure_ID", "CatalogStructure_Parent_CatalogStructure_ID", "CatalogStructure_NodeOrder")
            tool.CreateExpandedHierarchy(dbs)

            dbs.Execute()
        Finally
            dbs.Dispose()
            dbs = Nothing
        End Try
    End Sub

End Class
End Namespace
