' Drives a catalog business item: copying it, deleting it, building its element tree from
' products, changing element export templates, and starting print, web and CD exports. Structure
' elements are rows in terpCatalogsStructures, linked to their catalog by
' CatalogStructure_Catalog_ID and to each other by a parent ID and a semicolon-separated
' CatalogStructure_ParentPath. The bulk operations queue their writes in a DBScript and execute it
' in batches of about a hundred rows, starting a new transaction after each batch. The tree grid
' and menu handlers route user actions to ChangeExportTemplate. AddCatalogPreview fills the
' preview menus from document links whose dimension has the matching custom bit.
Imports System.Collections.Generic
Imports Nortavex.ObjectModel
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Infos
Imports System.Windows.Forms
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BusinessSuite.Catalogs.Export

Namespace Catalogs
    ''' <summary>
    ''' Catalog business item; the structure methods work through the inherited Properties,
    ''' GetTable, CreateItem and OpenItem, keyed by this item's Catalog_ID.
    ''' </summary>
    Public Class Catalog
        Inherits BusinessSuiteBase

        ''' <summary>
        ''' Creating a catalog item through this class always throws, so the methods below only
        ''' operate on catalogs that already exist and are opened.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            Throw New NotImplementedException("Catalogs Product Catalogs are obsolete")
        End Sub

        ''' <summary>
        ''' Runs after the base layout has finished, so the three class-name properties already
        ''' exist when they are adjusted.
        ''' </summary>
        Protected Overrides Sub OnLayoutComplete()
            MyBase.OnLayoutComplete()

            Try
                ' Each call works on one of the three exporter class-name properties. If any
                ' property lookup throws, the exception is logged and the remaining calls in this
                ' block are skipped.
                SetClassNameProperty("Catalog_ClassnamePrint", GetType(Export.PrintExport))
                SetClassNameProperty("Catalog_ClassnameWeb", GetType(Export.WebExportBase))
                SetClassNameProperty("Catalog_ClassnameCD", GetType(Export.CDExport))
            Catch e As Exception
                Portal.Trace.Log(e, Me)
            End Try
        End Sub

        ''' <summary>
        ''' The base handler runs first. Only two named tree grids get extra handling, and other
        ''' senders pass through untouched.
        ''' </summary>
        Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)

            Select Case sender.Name
                Case "TGJournal"
                    Select Case e.Name
                        Case "MenuItem.OpenItem"
                            e.Handled = True
                            With DirectCast(sender, OblaTec.BW2Browser.Controls.TreeGrid)
                                ' Opens the journal row under the cursor, using the grid's own ID
                                ' and BOID columns, and shows it at once. Handled is set first so
                                ' no further handler acts on the menu item.
                                OpenItem(CLng(.InnerTable.GetValue(.IDColumn)), CLng(.InnerTable.GetValue(.BOIDColumn)), BusinessItem.OpenStyle.Normal).Show()
                            End With
                    End Select

                Case "TGCatalogElements"
                    ' Each context-menu request builds a fresh MenuBar holding only the
                    ' ChangeExportTemplate menu, which replaces the grid's row menu for this
                    ' opening.
                    If TypeOf e Is OblaTec.BW2Browser.Controls.TreeGrid.OnShowContextMenu Then
                        Dim MenuBar As New OblaTec.BW2Browser.Tools.MenuBar

                        MenuBar.Add(Menus("ChangeExportTemplate"))

                        DirectCast(sender, OblaTec.BW2Browser.Controls.TreeGrid).RowContextMenu = MenuBar
                    ElseIf e.Name = "ActionBeforeInvokeMultiple" Then
                        ' Before a multi-row action runs, the selection is trimmed. Any selected
                        ' element whose parent is also selected is dropped, so the action reaches
                        ' a subtree through its selected root only.
                        Dim ActionCallerInfo = DirectCast(e.Argument("ActionCallerInfo"), ActionCallerInfo)
                        If ActionCallerInfo.IsMultiAction Then
                            Dim ItemBOIDs = ActionCallerInfo.RelatedItemBOIDRange
                            Dim ItemIDs = ActionCallerInfo.RelatedItemIDRange
                            ' Maps each selected item ID to its BOID, so the two parallel ranges
                            ' can be filtered together. Add throws if the same ID is selected
                            ' twice.
                            Dim ItemCatalogStrctures = New Hashtable()

                            Dim SelectedItemsString As String = ""
                            ' Builds the SQL IN list from the selected IDs in selection order, for
                            ' example IDs 5, 7 and 9 give "5,7,9".
                            For i As Integer = 0 To ItemIDs.GetUpperBound(0)
                                If SelectedItemsString <> "" Then SelectedItemsString &= ","
                                SelectedItemsString &= CStr(ItemIDs(i))

                                ItemCatalogStrctures.Add(ItemIDs(i), ItemBOIDs(i))
                            Next

                            ' Returns the IDs of all elements of this catalog whose parent is one
                            ' of the selected elements, which means the selected element's
                            ' children.
                            Dim Query As String = "SELECT CatalogStructure_ID FROM terpCatalogsStructures "
                            Query &= "WHERE CatalogStructure_Catalog_ID = " & CLng(Properties("Catalog_ID").Value)
                            Query &= " AND CatalogStructure_Parent_CatalogStructure_ID IN (" & SelectedItemsString & ")"
                            Dim ChildrenTable = Portal.GetTable(Query)

                            ' Example: if 5 and 7 are selected and 7's parent is 5, the query
                            ' returns 7 along with 5's other children. Only 7 is in the map, so it
                            ' is removed, and the action keeps just 5.
                            For i As Integer = 0 To ChildrenTable.RowCount - 1
                                Dim CheckKey = CType(ChildrenTable.GetValue(i, 0), Long)
                                If ItemCatalogStrctures.ContainsKey(CheckKey) Then
                                    ItemCatalogStrctures.Remove(CheckKey)
                                End If
                            Next

                            ' The arrays are sized to the remaining entries. The upper bound is
                            ' Count - 1, because VB array declarations give the last index, not
                            ' the length.
                            Dim BOIDs(ItemCatalogStrctures.Count - 1) As Long
                            Dim IDs(ItemCatalogStrctures.Count - 1) As Long
                            ' A Hashtable enumerates Keys and Values in the same order, so IDs(n)
                            ' and BOIDs(n) still belong to the same item after the copy.
                            ItemCatalogStrctures.Keys.CopyTo(IDs, 0)
                            ItemCatalogStrctures.Values.CopyTo(BOIDs, 0)

                            ActionCallerInfo.RelatedItemIDRange = IDs
                            ActionCallerInfo.RelatedItemBOIDRange = BOIDs
                        End If
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Only left clicks are handled. Each key selects a Dimension_CustomBit filter for the
        ''' browse and the structure column to write; bits 01, 02 and 03 pair with print, web and
        ''' CD, matching AddCatalogPreview.
        ''' </summary>
        Protected Overrides Sub OnMenuItemClickInternal(ByVal sender As OblaTec.BW2Browser.Tools.MenuItem, ByVal Button As System.Windows.Forms.MouseButtons)
            MyBase.OnMenuItemClickInternal(sender, Button)

            If Button = System.Windows.Forms.MouseButtons.Left Then
                Select Case sender.Key
                    Case "ChangePrintExportTemplate"
                        ChangeExportTemplate("Dimension_CustomBit01=1", "CatalogStructure_ExportTemplate_Dimension_ID")
                    Case "ChangeWebExportTemplate"
                        ChangeExportTemplate("Dimension_CustomBit02=1", "CatalogStructure_WebExportTemplate_Dimension_ID")
                    Case "ChangeCDExportTemplate"
                        ChangeExportTemplate("Dimension_CustomBit03=1", "CatalogStructure_CDExportTemplate_Dimension_ID")

                End Select
            End If
        End Sub

        ''' <summary>
        ''' Fills a newly created catalog from this one. CopyFrom copies every property, and then
        ''' the five caption fields are overwritten with a localized prefix.
        ''' </summary>
        Protected Overridable Sub OnCopyCatalog(ByVal NewBItem As BusinessItem)
            Dim AddToCaption = GetCaptionByKey("CopyOf") & " "

            NewBItem.CopyFrom(Me)
            ' Example: if the CopyOf caption is "Copy of" and Caption_Caption01 is "Spring", the
            ' new caption is "Copy of Spring". A Nothing caption converts to an empty string,
            ' leaving only the prefix.
            NewBItem.Properties.Item("Caption_Caption01").Value = AddToCaption & CStr(Properties.Item("Caption_Caption01").Value)
            NewBItem.Properties.Item("Caption_Caption02").Value = AddToCaption & CStr(Properties.Item("Caption_Caption02").Value)
            NewBItem.Properties.Item("Caption_Caption03").Value = AddToCaption & CStr(Properties.Item("Caption_Caption03").Value)
            NewBItem.Properties.Item("Caption_Caption04").Value = AddToCaption & CStr(Properties.Item("Caption_Caption04").Value)
            NewBItem.Properties.Item("Caption_Caption05").Value = AddToCaption & CStr(Properties.Item("Caption_Caption05").Value)
        End Sub

        ''' <summary>
        ''' Turns off list validation on the named property and writes its current value back so it
        ''' is kept as free text. Read-only properties are unlocked just for the write and then
        ''' locked again. An empty value is left as it is.
        ''' </summary>
        Private Sub SetClassNameProperty(ByVal PropertyName As String, ByVal BaseType As Type)
            Dim Prop As BusinessProperty = Properties(PropertyName)
            Dim ClassName As String = CStr(Prop.Value)

            Prop.ListStrict = False

            If ClassName <> "" Then
                If Prop.ReadOnly Then
                    Prop.ReadOnly = False
                    Prop.Value = ClassName
                    Prop.ReadOnly = True
                Else
                    Prop.Value = ClassName
                End If
            End If
        End Sub

        <CallableAction(CallableActionMode.None)>
        Public Overridable Sub CopyCatalog()

            Try
                Application.Hourglass()
                Application.StatusProgressVisible = True
                ' One script collects all element inserts. The transaction is opened now and
                ' committed each time Execute runs.
                Dim DBScript As DBScript = Portal.CreateDBScript
                DBScript.AddBeginTransaction()
                DBScript.AddCommitAllTransactionsOnExecute()

                UpdateProgressBar(0, "CreateCatalog")
                ' The new catalog uses this item's own business object GUID. It is saved and
                ' closed straight away, so its database ID exists before any element refers to it.
                Dim NewCatalog As BusinessItem = CreateItem(BusinessObject.GUID, True)
                OnCopyCatalog(NewCatalog)
                NewCatalog.SaveAndClose()
                Dim NewID As Long = NewCatalog.ID
                UpdateProgressBar(100, "CreateCatalog")

                Dim Query As String
                Query = "SELECT * FROM terpCatalogsStructures"
                Query &= " WHERE CatalogStructure_Catalog_ID = " & CLng(Properties("Catalog_ID").Value)
                Query &= " ORDER BY CatalogStructure_NodeOrder"

                Dim ElementTable As Table = GetTable(Query)
                ' Both the ID and the parent-ID columns are passed. The loop below needs every
                ' parent row to come before its children, because a parent missing from
                ' NewElementsHash is treated as a root.
                TableUtilities.UpdateLevelOrder(ElementTable, "CatalogStructure_ID", "CatalogStructure_Parent_CatalogStructure_ID")

                ' Maps the old CatalogStructure_ID to the new element's GUID. The GUID is known
                ' before saving, while the new numeric ID only exists once the script runs.
                Dim NewElementsHash As New Hashtable
                Dim epoc As Integer = 1
                For i As Integer = 0 To ElementTable.RowCount - 1
                    Dim ElementItemTypeID As Long = CLng(ElementTable.GetValue(i, "CatalogStructure_ItemType_Dimension_ID"))
                    Dim ElementType As CatalogElement.Type = CatalogElement.GetElementType(Portal.GetItemGUIDbyID(ElementItemTypeID))

                    ' Every copied element is created with the same element GUID that
                    ' InsertStructureFromProduct uses for its rows.
                    Dim NewElement As BusinessItem = CreateItem("b1bc2324-b6fc-4441-a733-a675857d2b3f", True)

                    NewElementsHash.Add(CLng(ElementTable.GetValue(i, "CatalogStructure_ID")), NewElement.GUID)

                    Dim Element As BusinessItem = OpenItem(CLng(ElementTable.GetValue(i, "CatalogStructure_ID")), BusinessItem.OpenStyle.OpenForWrite, Nothing)
                    ' The source element is opened for write only so that its
                    ' CatalogElement.CopyTo can fill the new element with the type and linked item
                    ' read from it. It is then closed without changes.
                    DirectCast(Element, CatalogElement).CopyTo(NewElement, ElementType, CLng(Element.Properties("CatalogStructure_Item_ID").Value))
                    Element.Close()

                    NewElement.Properties("CatalogStructure_Catalog_ID").Value = NewID
                    ' NodeOrder is renumbered from 1 in the sorted table order, so the copy gets
                    ' gap-free ordering even if the source had gaps.
                    NewElement.Properties("CatalogStructure_NodeOrder").Value = i + 1
                    NewElement.Properties("CatalogStructure_ItemType_Dimension_ID").Value = ElementItemTypeID

                    Dim ElementParentPath As String = CStr(ElementTable.GetValue(i, "CatalogStructure_ParentPath"))
                    If ElementParentPath Is Nothing Then ElementParentPath = ""

                    ' A semicolon means the old element had more than one ancestor. For example
                    ' "12;15" gives True and "15" gives False. This decides whether the new path
                    ' must include the parent's own path.
                    Dim HasAncestor As Boolean = InStr(ElementParentPath, ";") > 0

                    Dim ParentNewElementID As Long = CLng(ElementTable.GetValue(i, "CatalogStructure_Parent_CatalogStructure_ID"))
                    ' The parent was copied earlier in this loop, and its insert is already queued
                    ' ahead of the SELECT below. The parent's new Item_ID is looked up by GUID
                    ' into the result set "Element".
                    If NewElementsHash.ContainsKey(ParentNewElementID) Then

                        DBScript.AddSelect("Element", "SELECT Item_ID FROM tbw2Items WHERE Item_Guid='" & CStr(NewElementsHash(ParentNewElementID)) & "'")

                        ' The parent ID is stored as a placeholder that the script replaces with
                        ' the Element result when it runs, because the new numeric ID is not known
                        ' on the client.
                        Dim idres As New ResolveID(New ItemUniqueId("[{ResultSet.Element.Item_ID}]"))
                        NewElement.Properties("CatalogStructure_Parent_CatalogStructure_ID").Value = idres

                        ' Reads the new parent's stored path into the result set
                        ' "ElementParentPath", so the child's path can be built from it in the
                        ' UPDATE below.
                        DBScript.AddSelect("ElementParentPath", "SELECT CatalogStructure_ParentPath FROM terpCatalogsStructures WHERE CatalogStructure_ID=[{ResultSet.Element.Item_ID}]")
                    Else
                        ' Without a copied parent, the element becomes a root: its parent is 0,
                        ' and clearing the path skips the path UPDATE.
                        NewElement.Properties("CatalogStructure_Parent_CatalogStructure_ID").Value = 0L
                        ElementParentPath = ""
                    End If

                    NewElement.SaveAndCloseToDBScript(DBScript, False)
                    If ElementParentPath <> "" Then
                        ' Example: old path "12;15" becomes "<new parent's path>;<new parent ID>".
                        ' A single-level path "15" becomes just "<new parent ID>". The target row
                        ' is found through the new element's resolver string.
                        If HasAncestor Then
                            DBScript.AddSQL("UPDATE terpCatalogsStructures SET CatalogStructure_ParentPath='[{ResultSet.ElementParentPath.CatalogStructure_ParentPath}];[{ResultSet.Element.Item_ID}]' WHERE CatalogStructure_ID=" & ResolveID.GetResolverString(DBScript, NewElement.GUID))
                        Else
                            DBScript.AddSQL("UPDATE terpCatalogsStructures SET CatalogStructure_ParentPath='[{ResultSet.Element.Item_ID}]' WHERE CatalogStructure_ID=" & ResolveID.GetResolverString(DBScript, NewElement.GUID))
                        End If
                    End If

                    ' epoc is checked after each element. The first Execute comes after 101
                    ' elements and each later one after 100. Every batch is committed and a new
                    ' transaction is opened.
                    If epoc > 100 Then
                        epoc = 1
                        DBScript.Execute()
                        DBScript.AddBeginTransaction()
                        DBScript.AddCommitAllTransactionsOnExecute()
                    End If
                    epoc += 1

                    ' This overload reports progress as a fraction: i + 1 elements done out of
                    ' RowCount.
                    UpdateProgressBar(ElementTable.RowCount, i + 1, "CreateCatalogElements")
                Next

                DBScript.Execute()

                UpdateProgressBar(100, "Done")
            Catch ex As Exception
                Portal.Trace.UserTrace(ex, Me)
            Finally
                Application.StatusProgressVisible = False
                Application.EndHourglass()
            End Try
        End Sub

        <CallableAction(CallableActionMode.None)>
        Public Overridable Sub DeleteCatalog()
            ' The deletion runs for any answer other than Cancel.
            If MsgBox("AskDeleteCatalog", "Prime", OblaTec.BW2Browser.Forms.MessageBoxStyle.Question, OblaTec.BW2Browser.Forms.MessageBoxButtonStyle.YesNo, Nothing, "") <> OblaTec.BW2Browser.Forms.MessageBoxButton.Cancel Then

                Try
                    Application.Hourglass()
                    Application.StatusProgressVisible = True
                    Dim DBScript As DBScript = Portal.CreateDBScript
                    DBScript.AddBeginTransaction()
                    DBScript.AddCommitAllTransactionsOnExecute()
                    ' The script runs on the server. Elements are deleted in batches using the
                    ' same 101-then-100 rhythm as the copy.
                    DBScript.ExecuteOnServer = True

                    Dim ElementTable As Table
                    Dim CatalogID = CLng(Properties("Catalog_ID").Value)
                    Dim Query As String
                    Query = "SELECT * FROM terpCatalogsStructures "
                    Query &= "WHERE CatalogStructure_Catalog_ID = " & CatalogID
                    Query &= " ORDER BY CatalogStructure_NodeOrder"

                    ElementTable = GetTable(Query)
                    TableUtilities.UpdateLevelOrder(ElementTable, "CatalogStructure_ID", "CatalogStructure_Parent_CatalogStructure_ID")

                    Dim epoc As Integer = 1
                    For i As Integer = 0 To ElementTable.RowCount - 1
                        ' Each element is deleted by its ID and BOID through the unchecked delete,
                        ' one call per structure row.
                        DBScript.AddDeleteItemUnchecked(CType(ElementTable.GetValue(i, "CatalogStructure_ID"), Long), CType(ElementTable.GetValue(i, "CatalogStructure_BOID"), Long))
                        If epoc > 100 Then
                            epoc = 1
                            DBScript.Execute()
                            DBScript.AddBeginTransaction()
                            DBScript.AddCommitAllTransactionsOnExecute()
                        End If
                        epoc += 1
                        UpdateProgressBar(ElementTable.RowCount, i + 1, "")
                    Next

                    ' The catalog item itself is queued after all its elements and executed last.
                    ' If an earlier batch throws, the catalog survives and only some elements are
                    ' gone.
                    UpdateProgressBar(0, "DeleteCatalog")
                    DBScript.AddDeleteItemUnchecked(CatalogID, CType(Properties("Catalog_BOID").Value, Long))
                    DBScript.Execute()
                    UpdateProgressBar(100, "DeleteCatalog")
                Catch ex As Exception
                    Portal.Trace.UserTrace(ex, Me)
                Finally
                    Application.StatusProgressVisible = False
                    Application.EndHourglass()
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Removes the current structure before a rebuild. It returns True only when the user
        ''' answered Cancel, which tells the caller to stop. An empty structure returns False
        ''' without asking.
        ''' </summary>
        Private Function DeleteOldStructure() As Boolean
            Dim Query As String
            Query = "SELECT * FROM terpCatalogsStructures "
            ' Uses the item's ID here, while the other queries use the Catalog_ID property.
            Query &= "WHERE CatalogStructure_Catalog_ID = " & ID
            Query &= " ORDER BY CatalogStructure_NodeOrder"

            Dim ElementTable As Table = GetTable(Query)
            TableUtilities.UpdateLevelOrder(ElementTable, "CatalogStructure_ID", "CatalogStructure_Parent_CatalogStructure_ID")

            If ElementTable.RowCount > 0 Then
                ' Any answer except Cancel goes on to delete every existing element.
                If MsgBox("AskInsertStructure", "Prime", OblaTec.BW2Browser.Forms.MessageBoxStyle.Question, OblaTec.BW2Browser.Forms.MessageBoxButtonStyle.YesNo, Nothing, "") = OblaTec.BW2Browser.Forms.MessageBoxButton.Cancel Then
                    Return True
                End If
            Else
                Return False
            End If


            Dim DBScript As DBScript = Portal.CreateDBScript
            DBScript.AddBeginTransaction()
            DBScript.AddCommitAllTransactionsOnExecute()

            Dim epoc As Integer = 1
            For i As Integer = 0 To ElementTable.RowCount - 1
                DBScript.AddDeleteItemUnchecked(CType(ElementTable.GetValue(i, "CatalogStructure_ID"), Long), CType(ElementTable.GetValue(i, "CatalogStructure_BOID"), Long))
                If epoc > 100 Then
                    epoc = 1
                    DBScript.Execute()
                    DBScript.AddBeginTransaction()
                    DBScript.AddCommitAllTransactionsOnExecute()
                End If
                epoc += 1
                UpdateProgressBar(ElementTable.RowCount, i + 1, "")
            Next
            ' The last batch is executed. Control then reaches End Function without a Return, so
            ' the result is False and InsertStructureFromProduct goes on to build the new
            ' structure.
            DBScript.Execute()
            UpdateProgressBar(100, "")
        End Function

        <CallableAction(CallableActionMode.None)>
        Public Overridable Sub InsertStructureFromProduct()

            Try
                Application.Hourglass()
                Application.StatusProgressVisible = True
                ' Must run first. It shows its question, and possibly deletes, while the hourglass
                ' is already showing.
                If DeleteOldStructure() Then Return

                '1. A querry with OrderBy that selects all products and classes and groups from catalog
                Dim Query As String
                Query = "SELECT terpProducts.*, "
                Query &= "ClassCap.Caption_ID AS ClassID, ClassCap.Caption_Caption01 as Class01, ClassCap.Caption_Caption02 as Class02, ClassCap.Caption_Caption03 as Class03, ClassCap.Caption_Caption04 as Class04, ClassCap.Caption_Caption05 as Class05, "
                Query &= "GroupCap.Caption_ID AS GroupID, GroupCap.Caption_Caption01 as Group01, GroupCap.Caption_Caption02 as Group02, GroupCap.Caption_Caption03 as Group03, GroupCap.Caption_Caption04 as Group04, GroupCap.Caption_Caption05 as Group05 "
                Query &= "FROM terpProducts "
                Query &= "LEFT OUTER JOIN terpCaptions AS ClassCap ON Product_Class_Dimension_ID = ClassCap.Caption_ID "
                Query &= "LEFT OUTER JOIN terpCaptions AS GroupCap ON Product_Group_Dimension_ID = GroupCap.Caption_ID "
                ' Only products whose BOID matches the ID found for this GUID are read. Both
                ' caption joins are outer joins, so products without a class or group still
                ' produce rows.
                Query &= "WHERE Product_BOID = " & Portal.GetItemIDbyGUID("6c0f577e-43c8-41a5-9e21-507dec6a7e98") 'definition
                ' Sorting by class, then group, then code puts each class's products together, and
                ' each group's products together within a class. The change detection below
                ' depends on this.
                Query &= " ORDER BY Product_Class_Dimension_ID, Product_Group_Dimension_ID, Product_Code"

                Dim ElementTable As Table = GetTable(Query)

                ' The ID of the dimension coded 'standard' in the export-template business object.
                ' It is assigned to every product element as its print export template.
                Dim standardID As Long = CLng(GetSQLValue("SELECT Dimension_ID FROM terpDimensions WHERE Dimension_BOID = " & Portal.GetItemIDbyGUID("f93f1385-bdbc-4a7b-872a-7dd80feb8236") & " AND Dimension_Code = 'standard'"))
                Dim Count As Integer = ElementTable.RowCount
                Dim epoc As Integer = 1
                ' oldClass and oldGroup hold the previous row's IDs. A change in either starts a
                ' new grouping element.
                Dim oldClass As Long = 0
                Dim oldGroup As Long = 0
                ' Shared NodeOrder counter for classes, groups and products alike. Example: class
                ' A, group G, products P1 and P2 get orders 1, 2, 3 and 4.
                Dim loopIndex As Double = 1
                Dim hashID As New Hashtable
                Dim DBScript As DBScript = Portal.CreateDBScript
                DBScript.AddBeginTransaction()
                DBScript.AddCommitAllTransactionsOnExecute()

                For i As Integer = 0 To ElementTable.RowCount - 1
                    Dim newClass As Long = CLng(ElementTable.GetValue(i, "ClassID"))
                    Dim newGroup As Long = CLng(ElementTable.GetValue(i, "GroupID"))
                    '3. If Product_Class has a difference because of sort order or first row => create a row with Product_Class content: Class01 -> Class05
                    Dim newElement As BusinessItem = Nothing


                    If newClass <> oldClass Then
                        oldClass = newClass
                        ' Resetting the group makes the first group of every class get its own
                        ' element, even when that group ID also appeared under the previous class.
                        oldGroup = 0

                        ' A class ID of 0 creates no element. Its groups then have no class parent
                        ' and become roots.
                        If oldClass <> 0 Then
                            newElement = CreateItem("b1bc2324-b6fc-4441-a733-a675857d2b3f", True)
                            ' hashID holds class IDs and group IDs together. A group ID that
                            ' appears in a second block, for example under another class, then
                            ' maps to the group element of its latest block.
                            hashID.Add(newClass, newElement.GUID)

                            newElement.Properties("CatalogStructure_NodeOrder").Value = loopIndex
                            newElement.Properties("CatalogStructure_ItemType_Dimension_ID").Value = Portal.GetItemIDbyGUID(CatalogElement.GetElementTypeGUID(CatalogElement.Type.Grouping))
                            newElement.Properties("CatalogStructure_Catalog_ID").Value = Me.ID
                            ' A grouping element's Item_ID resolves to the element's own new ID,
                            ' because no separate item stands behind it.
                            newElement.Properties("CatalogStructure_Item_ID").Value = New ResolveID(newElement.UniqueId)
                            newElement.Properties("CatalogStructure_ExportTemplate_Dimension_ID").Value = 0L

                            ' The class's short text is used as the element code, and the five
                            ' class captions become its captions.
                            newElement.Properties("Dimension_Code").Value = Portal.Cache.GetItemTextShort(newClass)
                            newElement.Properties("Caption_Caption01").Value = ElementTable.GetValue(i, "Class01")
                            newElement.Properties("Caption_Caption02").Value = ElementTable.GetValue(i, "Class02")
                            newElement.Properties("Caption_Caption03").Value = ElementTable.GetValue(i, "Class03")
                            newElement.Properties("Caption_Caption04").Value = ElementTable.GetValue(i, "Class04")
                            newElement.Properties("Caption_Caption05").Value = ElementTable.GetValue(i, "Class05")

                            newElement.SaveAndCloseToDBScript(DBScript, False)
                            loopIndex += 1
                        End If
                    End If

                    If newGroup <> oldGroup Then
                        oldGroup = newGroup
                        '4. If Product_Group has a difference because of sort order => create a row with  Product_Group content: Group01 -> Group05
                        '   The procedure in 3. and 4. must change the Product position value!! 
                        If oldGroup <> 0 Then
                            newElement = CreateItem("b1bc2324-b6fc-4441-a733-a675857d2b3f", True)
                            ' The indexer assignment, unlike Add at the class step, does not throw
                            ' when the same group ID comes up again.
                            hashID(newGroup) = newElement.GUID

                            newElement.Properties("CatalogStructure_NodeOrder").Value = loopIndex
                            newElement.Properties("CatalogStructure_ItemType_Dimension_ID").Value = Portal.GetItemIDbyGUID(CatalogElement.GetElementTypeGUID(CatalogElement.Type.Grouping))
                            newElement.Properties("CatalogStructure_Catalog_ID").Value = Me.ID
                            newElement.Properties("CatalogStructure_Item_ID").Value = New ResolveID(newElement.UniqueId)
                            newElement.Properties("CatalogStructure_ExportTemplate_Dimension_ID").Value = 0L

                            newElement.Properties("Dimension_Code").Value = Portal.Cache.GetItemTextShort(newGroup)
                            newElement.Properties("Caption_Caption01").Value = ElementTable.GetValue(i, "Group01")
                            newElement.Properties("Caption_Caption02").Value = ElementTable.GetValue(i, "Group02")
                            newElement.Properties("Caption_Caption03").Value = ElementTable.GetValue(i, "Group03")
                            newElement.Properties("Caption_Caption04").Value = ElementTable.GetValue(i, "Group04")
                            newElement.Properties("Caption_Caption05").Value = ElementTable.GetValue(i, "Group05")

                            ' The group hangs under the class element created for the same class.
                            ' Without one it is a root with parent 0.
                            If hashID.ContainsKey(newClass) Then
                                newElement.Properties("CatalogStructure_Parent_CatalogStructure_ID").Value = New ResolveID(New ItemUniqueId(CStr(hashID(newClass))))
                            Else
                                newElement.Properties("CatalogStructure_Parent_CatalogStructure_ID").Value = 0L
                            End If

                            newElement.SaveAndCloseToDBScript(DBScript, False)
                            Dim ParentPath As String = ""
                            ' A group's path is just its class element's resolved ID. A root group
                            ' gets no path UPDATE.
                            If hashID.ContainsKey(newClass) Then ParentPath = ResolveID.GetResolverString(DBScript, CStr(hashID(newClass)))
                            If ParentPath <> "" Then DBScript.AddSQL("UPDATE terpCatalogsStructures SET CatalogStructure_ParentPath = '" & ParentPath & "' WHERE CatalogStructure_ID = " & ResolveID.GetResolverString(DBScript, newElement.GUID))
                            loopIndex += 1
                        End If
                    End If

                    '5. Add a row with the Product = Product_ID
                    '   All rows must increase the sort order value in the catalog!
                    newElement = CreateItem("b1bc2324-b6fc-4441-a733-a675857d2b3f", True)
                    ' A product element is written for every row, including rows without a class
                    ' or group.
                    newElement.Properties("CatalogStructure_NodeOrder").Value = loopIndex
                    newElement.Properties("CatalogStructure_ItemType_Dimension_ID").Value = Portal.GetItemIDbyGUID(CatalogElement.GetElementTypeGUID(CatalogElement.Type.ProductVariant))
                    newElement.Properties("CatalogStructure_Catalog_ID").Value = Me.ID
                    ' Product elements point at the real Product_ID. Grouping elements instead
                    ' point at themselves.
                    newElement.Properties("CatalogStructure_Item_ID").Value = CLng(ElementTable.GetValue(i, "Product_ID"))
                    newElement.Properties("CatalogStructure_ExportTemplate_Dimension_ID").Value = standardID
                    ' The parent is the element of the current group block. When the group ID is
                    ' 0, no key 0 exists in the map, so the product becomes a root even if its
                    ' class has an element.
                    If hashID.ContainsKey(oldGroup) Then
                        newElement.Properties("CatalogStructure_Parent_CatalogStructure_ID").Value = New ResolveID(New ItemUniqueId(CStr(hashID(oldGroup))))
                    Else
                        newElement.Properties("CatalogStructure_Parent_CatalogStructure_ID").Value = 0L
                    End If

                    newElement.SaveAndCloseToDBScript(DBScript, False)
                    Dim groupParentPath As String = ""
                    Dim groupPath As String = ""
                    ' The class part is used only when both the class and the group have elements.
                    ' Together with groupPath below, this gives "<class>;<group>", or only
                    ' "<group>" when the class has none.
                    If hashID.ContainsKey(newClass) AndAlso hashID.ContainsKey(newGroup) Then groupParentPath = ResolveID.GetResolverString(DBScript, CStr(hashID(newClass)))
                    If hashID.ContainsKey(oldGroup) Then groupPath = ResolveID.GetResolverString(DBScript, CStr(hashID(oldGroup)))
                    Dim path As String = groupParentPath
                    If path <> "" AndAlso groupPath <> "" Then
                        path &= ";" & groupPath
                    ElseIf groupPath <> "" Then
                        path = groupPath
                    End If

                    If path <> "" Then DBScript.AddSQL("UPDATE terpCatalogsStructures SET CatalogStructure_ParentPath = '" & path & "' WHERE CatalogStructure_ID = " & ResolveID.GetResolverString(DBScript, newElement.GUID))
                    loopIndex += 1

                    ' epoc counts product rows only. A batch also holds the class and group
                    ' elements queued since the last Execute, so it can hold more than 101
                    ' elements.
                    If epoc > 100 Then
                        epoc = 1
                        DBScript.Execute()
                        DBScript.AddBeginTransaction()
                        DBScript.AddCommitAllTransactionsOnExecute()
                    End If
                    epoc += 1
                    UpdateProgressBar(Count, i + 1, "CreateCatalogElements")
                Next

                DBScript.Execute()
                UpdateProgressBar(100, "Done")
            Catch e As Exception
                ' Writes the exception to the item's own trace. Batches already executed stay
                ' committed.
                Trace(e)
            Finally
                Application.StatusProgressVisible = False
                Application.EndHourglass()
            End Try
        End Sub

        <CallableAction(CallableActionMode.None)>
        Public Overridable Sub PrintCatalog()
            ' All three export actions hand this catalog to ExportEngine with the whole range and
            ' differ only in the export type.
            ExportEngine.ExportCatalog(Me, ExportEngine.ExportType.Print, Dialog.DialogBase.Range.All, True)
        End Sub

        <CallableAction(CallableActionMode.None)>
        Public Overridable Sub ExportCatalogForWeb()
            ExportEngine.ExportCatalog(Me, ExportEngine.ExportType.Web, Dialog.DialogBase.Range.All, True)
        End Sub


        <CallableAction(CallableActionMode.None)>
        Public Overridable Sub ExportCatalogForCD()
            ExportEngine.ExportCatalog(Me, ExportEngine.ExportType.CD, Dialog.DialogBase.Range.All, True)
        End Sub

        ''' <summary>
        ''' Writes one chosen export-template dimension into ExportTemplatePropName for every
        ''' selected element of the catalog tree grid. BrowseRestriction limits the browse to
        ''' dimensions with the matching custom bit.
        ''' </summary>
        Private Sub ChangeExportTemplate(ByVal BrowseRestriction As String, ByVal ExportTemplatePropName As String)

            Try
                Application.Hourglass()
                Dim TreeGrid As OblaTec.BW2Browser.Controls.TreeGrid = CType(Host.Control("TGCatalogElements"), OblaTec.BW2Browser.Controls.TreeGrid)
                Dim Button As OblaTec.BW2Browser.Forms.MessageBoxButton = OblaTec.BW2Browser.Forms.MessageBoxButton.OK

                ' The browse is opened on the same business object whose 'standard' dimension the
                ' product import uses, with the current row's structure ID passed in. Button is
                ' read afterwards to see how the browse ended.
                Dim DimID As Long = Browse("f93f1385-bdbc-4a7b-872a-7dd80feb8236", CLng(TreeGrid.InnerTable.GetValue("CatalogStructure_ID")), BrowseRestriction, "", Button)

                ' Nothing is written unless Button is OK when Browse returns.
                If Button = OblaTec.BW2Browser.Forms.MessageBoxButton.OK Then
                    Dim SelectedIDs As Long() = TreeGrid.GetSelectedIDs

                    ' Converts the selected IDs to strings so Join can build the IN list, for
                    ' example IDs 3 and 8 give "3,8".
                    Dim TempArr(SelectedIDs.GetUpperBound(0)) As String

                    For i As Integer = 0 To SelectedIDs.GetUpperBound(0)
                        TempArr(i) = CStr(SelectedIDs(i))
                    Next

                    Dim IDs As String = Join(TempArr, ",")
                    Dim DBS As DBScript = Portal.CreateDBScript
                    DBS.AddBeginTransaction()
                    DBS.AddCommitAllTransactionsOnExecute()

                    ' A single UPDATE sets the column on all selected rows in one transaction. The
                    ' column name is the literal passed by OnMenuItemClickInternal.
                    DBS.AddSQL("UPDATE terpCatalogsStructures SET " & ExportTemplatePropName & " = " & DimID & " WHERE CatalogStructure_ID IN (" & IDs & ")")
                    DBS.Execute()

                    ' Reloads the grid so it shows the new template IDs.
                    TreeGrid.RefreshData()
                End If
            Catch e As Exception
                Portal.Trace.Log(e, Me)
            Finally
                Application.EndHourglass()
            End Try
        End Sub

        ''' <summary>
        ''' Adds one preview action per matching export-template document under the menu item for
        ''' the given export type. An unknown type leaves the key empty and normally finds no menu
        ''' item.
        ''' </summary>
        Friend Shared Sub AddCatalogPreview(ByVal ExportType As Dialog.DialogType, ByVal sharedactions As SharedActions, ByVal ItemID As Long, ByVal boi As BusinessObjectInfo)
            Dim PreviewItemKey As String = ""

            Select Case ExportType
                Case BusinessSuite.Catalogs.Export.Dialog.DialogType.Print
                    PreviewItemKey = "PrintPreview"
                Case BusinessSuite.Catalogs.Export.Dialog.DialogType.Web
                    PreviewItemKey = "WebPreview"
                Case BusinessSuite.Catalogs.Export.Dialog.DialogType.CD
                    PreviewItemKey = "CDPreview"
            End Select

            Dim PreviewItem As OblaTec.BW2Browser.Tools.MenuItem = sharedactions.MenuItem.FindMenuItem(PreviewItemKey)
            If PreviewItem IsNot Nothing Then

                ' An ItemID of 0 only disables the preview menu. No query is run.
                If ItemID = 0 Then
                    PreviewItem.Enabled = False
                Else
                    Dim x As String

                    x = "SELECT Document_ID, Document_Name FROM terpDocuments "
                    x &= " INNER JOIN terpDocumentsLinks ON DocumentLink_Document_ID = Document_ID "
                    x &= " INNER JOIN terpDimensions ON Dimension_ID = DocumentLink_Item_ID "
                    x &= " AND Document_RecycleBin = 0 "
                    ' The custom bit picks the template kind, using the same bit-to-type pairing
                    ' as the ChangeExportTemplate menu keys. Documents in the recycle bin are left
                    ' out through the join condition.
                    Select Case ExportType
                        Case BusinessSuite.Catalogs.Export.Dialog.DialogType.Print
                            x &= " AND Dimension_CustomBit01 = 1 " ' standard = place where is_standard = 1
                        Case BusinessSuite.Catalogs.Export.Dialog.DialogType.Web
                            x &= " AND Dimension_CustomBit02 = 1 " ' standard = place where is_standard = 1
                        Case BusinessSuite.Catalogs.Export.Dialog.DialogType.CD
                            x &= " AND Dimension_CustomBit03 = 1 " ' standard = place where is_standard = 1
                    End Select
                    Dim ExportTemplates = boi.Portal.GetTable(x)
                    ' With no linked template documents, the preview item stays in the menu but is
                    ' disabled.
                    If ExportTemplates.RowCount <= 0 Then
                        PreviewItem.Enabled = False
                    Else
                        For i As Integer = 0 To ExportTemplates.RowCount - 1
                            Dim ExportTemplateName = CStr(ExportTemplates.GetValue(i, "Document_Name"))
                            Dim ExportTemplateID = CStr(ExportTemplates.GetValue(i, "Document_ID"))

                            ' The action key carries the numeric DialogType and the document ID,
                            ' for example "invokepreview:" followed by the value of
                            ' DialogType.Print, then ":42". The document name is used as the menu
                            ' text.
                            sharedactions.AddActionToMenu(PreviewItem, "invokepreview:" & CInt(ExportType) & ":" & ExportTemplateID, (ExportTemplateName), "document", "", Nothing, ActionInfo.ActionShowInToolbar.No, ActionInfo.ControlActionAvailability.All)
                        Next
                    End If
                End If
            End If
        End Sub

    End Class

End Namespace
