' Gathers everything that deleting a business item brings with it, and copies items together with
' the dependent items they own. CollectDeleteItem checks delete permission and records the item in
' a shared DeleteInfo. It then runs one DBScript to find owned child rows, tree-structure
' descendants and parent values to refresh, and calls itself for each row found. References that
' only need clearing are queued as UPDATE statements in DeleteInfo.refcollstm instead.
' OnDeletePerformed takes a DBScript and its ResultSet, lets each DeleteInfo stored under
' "BW2DeleteInfo" finish, and raises item-deleted server events. CopyItem clones each collected
' dependency into the caller's DBScript and queues UPDATEs that point copied references at the new
' copies.
Imports OblaTec.BW2Browser.BusinessObjects.BusinessItem
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Global
Imports OblaTec.BW2Global.Language
Imports System.Text
Imports Nortavex.ObjectModel

Partial Public Class Portal

#Region "Delete"

    ''' <summary>
    ''' A script without a "BW2DeleteInfo" entry does nothing. A failure in one DeletePerformed call
    ''' is logged and does not stop the events for that DeleteInfo or for the remaining ones.
    ''' </summary>
    Private Sub OnDeletePerformed(ByVal dbs As Database.DBScript, ByVal rs As Database.ResultSet)
        Dim dil As ArrayList
        dil = CType(dbs("BW2DeleteInfo"), ArrayList)
        If Not dil Is Nothing Then
            For Each di As DeleteInfo In dil
                Try
                    di.DeletePerformed()
                Catch ex As Exception
                    Me.Trace.Log(ex, Me)
                End Try
                ' IDlist holds every item CollectDeleteItem finished, including tree nodes and
                ' owned children reached by recursion, so each gets its own event; coll supplies
                ' the BusinessObjectInfo each id was collected with.
                For Each id1 As Long In di.IDlist
                    Dim b As BusinessObjectInfo = CType(di.coll(id1), BusinessObjectInfo)
                    ' Events are raised here only for business objects whose
                    ' AllowServerEventsCreateUpdateDelete is False.
                    If Not b.AllowServerEventsCreateUpdateDelete Then
                        Dim se As BW2Global.ServerEvent
                        se = New BW2Global.ServerEvent()
                        se.ServerEvent_Item_ID = id1
                        se.ServerEvent_Type_ID = 12
                        se.ServerEvent_Item_BOID = b.ID
                        Me.Application.RaiseItemDeleted(se)
                    End If
                Next
            Next
        End If
    End Sub

#End Region

#Region " BWDeleteItem "

    ''' <summary>
    ''' Recursively adds an item, and everything its deletion drags along, to DeleteInfo without
    ''' deleting anything itself. An id already in DeleteInfo.coll returns at once, which stops
    ''' cycles and duplicate work when two paths reach the same item.
    ''' </summary>
    Friend Sub CollectDeleteItem(ByVal id As Long, ByVal boi As BusinessObjectInfo, ByVal DeleteInfo As DeleteInfo)
        'CollectDelete Item
        'only collected delete to prevent deleting itens before tests...

        If Not DeleteInfo.coll.Contains(id) Then
            ' Both the group-level and the item-level delete permission must hold. Either failure
            ' throws a BW2SecurityException whose inner PelriVexException carries
            ' Dependency(boi.ID, 0); because the check runs before coll.Add, the failing item is
            ' not recorded.
            If Not Me.User.HasPermission(boi.SecurityGroupGUID, ItemPermission.Delete, boi, id, Nothing) Then
                Throw New BW2SecurityException("no delete permission", New PelriVexException("no delete permission", New Dependency(boi.ID, 0)))
            ElseIf Not Me.User.HasItemPermissionDelete(boi, id) Then
                Throw New BW2SecurityException("no delete permission", New PelriVexException("no delete permission", New Dependency(boi.ID, 0)))
            End If
            ' The item moves from the pending set todelHT into coll, which the entry test checks,
            ' so it must be added before any recursion below can reach it again.
            DeleteInfo.todelHT.Remove(id)
            DeleteInfo.coll.Add(id, boi)

            ' Called once the item is in coll and before its dependencies are searched; the
            ' delHT/todelHT test that follows reads DeleteInfo after this call.
            boi.DeleteItem(id, DeleteInfo)

            ' Dependency search runs only while the item is neither finished (delHT) nor pending
            ' (todelHT). The Finally below marks it finished on every path, including the early
            ' Exit Sub returns and exceptions.
            If Not DeleteInfo.delHT.ContainsKey(id) AndAlso Not DeleteInfo.todelHT.ContainsKey(id) Then
                Try
                    Dim children As ArrayList

                    ' Business objects that depend on this one; their properties decide which rows
                    ' are deleted with the item and which references are cleared.
                    children = Me.ConfigurationInfo.BusinessObjectInfos.GetDependencies(boi.GUID)

                    Dim searchForTreeStructuresNodes As Boolean
                    ' Descendant nodes are searched only for business objects stored in
                    ' tbw2TreeStructuresNodes (matched case-insensitively), and only once per
                    ' node; nodes reached through the tree search are marked in tsnodes below and
                    ' skip it.
                    searchForTreeStructuresNodes = (boi.Tables.IndexOf("tbw2treestructuresnodes", StringComparison.InvariantCultureIgnoreCase) >= 0) _
                                                    AndAlso Not DeleteInfo.tsnodes.ContainsKey(id)

                    ' htParentProperties maps a table to a comma list of its m_RefreshRelatedItem
                    ' columns, e.g. "ParentA,ParentB". htParentSelect maps the same table to "
                    ' FROM <table> WHERE <prefix>ID=<id>", set on the table's first column only.
                    ' Together they build one SELECT per table.
                    Dim htParentProperties As New Hashtable
                    Dim htParentSelect As New Hashtable
                    Dim i As Integer

                    For i = 0 To boi.PropertyInfos.Count - 1
                        Dim pi As PropertyInfo
                        pi = boi.PropertyInfos(i)
                        If pi.m_UpdateParentBOProperty <> "" Then
                            ' Any property still configured with m_UpdateParentBOProperty stops
                            ' the whole collection with NotImplementedException.
                            Throw New NotImplementedException($"Update parent property is obsolete and no longer supported: {pi.Name}, {pi.m_UpdateParentBOProperty}")
                        End If
                        If pi.m_RefreshRelatedItem Then
                            Dim stm As String

                            ' Appending "" turns a missing entry into an empty string, so the
                            ' first column is added without a leading comma.
                            stm = CType(htParentProperties(pi.m_Table), String) & ""
                            If stm.Length > 0 Then stm &= ","
                            stm &= pi.m_Name
                            If Not htParentProperties.ContainsKey(pi.m_Table) Then
                                htParentSelect(pi.m_Table) = " FROM " & pi.m_Table & " WHERE " & Me.ConfigurationInfo.GetTableInfo(pi.m_Table).Prefix & "ID=" & id
                            End If
                            htParentProperties(pi.m_Table) = stm
                        End If
                        pi = Nothing
                    Next

                    ' Nothing to query, so the item keeps only its own entry, which the Finally
                    ' records.
                    If children.Count = 0 AndAlso Not searchForTreeStructuresNodes AndAlso htParentProperties.Count = 0 Then
                        Exit Sub
                    End If
                    ' itemCoupling holds the owning properties whose SELECTs are named "1", "2"
                    ' and so on in creation order; verif counts other queued queries, 1 for the
                    ' tree search.
                    Dim itemCoupling As New ArrayList()
                    Dim verif As Integer = 0

                    Dim dbs As DBScript
                    dbs = New DBScript(Me)

                    Dim rs As ResultSet

                    Try

                        If searchForTreeStructuresNodes Then
                            Dim s As String

                            ' Marked before querying so that a repeated visit of this node does
                            ' not search its descendants again.
                            DeleteInfo.tsnodes.Add(id, 1)

                            ' Fetches the node's position only when it has children; with no row,
                            ' the conditional block below skips the descendant query.
                            s = "SELECT TreeStructureNode_Order AS TSN_Order, TreeStructureNode_Level AS TSN_Level, TreeStructureNode_TreeStructure_ID AS TreeStructure_ID" & " FROM tbw2TreeStructuresNodes" & " WHERE TreeStructureNode_ID=" & id & " AND TreeStructureNode_HasChildren=1"
                            dbs.AddSelect("Root", s)

                            Dim sMinOrder As String
                            Dim sOrder As String
                            ' sMinOrder is the order of the next node after the root at the same
                            ' level, where the root's subtree ends; sOrder is used only in NOT
                            ' EXISTS, to test whether such a node exists.
                            sMinOrder = "(SELECT MIN(TreeStructureNode_Order)" & " FROM tbw2TreeStructuresNodes" & " WHERE TreeStructureNode_TreeStructure_ID=[{ResultSet.Root.TreeStructure_ID}]" & " AND TreeStructureNode_Order>[{ResultSet.Root.TSN_Order}]" & " AND TreeStructureNode_Level=[{ResultSet.Root.TSN_Level}])"
                            sOrder = "(SELECT TreeStructureNode_Order" & " FROM tbw2TreeStructuresNodes" & " WHERE TreeStructureNode_TreeStructure_ID=[{ResultSet.Root.TreeStructure_ID}]" & " AND TreeStructureNode_Order>[{ResultSet.Root.TSN_Order}]" & " AND TreeStructureNode_Level=[{ResultSet.Root.TSN_Level}])"
                            ' Descendants are later nodes of the same tree structure that sit
                            ' deeper than the root and come before that next sibling, or all later
                            ' deeper nodes if there is none. Example: root Order 10 Level 2, with
                            ' nodes 11/L3, 12/L4, 13/L2, 14/L3; sMinOrder is 13, so nodes 11 and
                            ' 12 are selected and 14 is not.
                            s = "SELECT TreeStructureNode_ID, TreeStructureNode_BOID" & " FROM tbw2TreeStructuresNodes" & " WHERE TreeStructureNode_TreeStructure_ID=[{ResultSet.Root.TreeStructure_ID}]" & " AND TreeStructureNode_Order>[{ResultSet.Root.TSN_Order}]" & " AND TreeStructureNode_Level>[{ResultSet.Root.TSN_Level}]" & " AND (NOT EXISTS " & sOrder & " OR TreeStructureNode_Order<" & sMinOrder & ")"
                            dbs.AddIf(DBCondition.NonEmpty, "Root")
                            ' Named "0" so the result loops below can tell tree descendants from
                            ' owned child rows, which start at "1".
                            dbs.AddSelect("0", s)
                            dbs.AddEndIf()
                            verif = 1
                        End If

                        For Each b As BusinessObjectInfo In children
                            Dim pis As PropertyInfos
                            pis = b.PropertyInfos
                            For i = 0 To pis.Count - 1

                                Dim pi As PropertyInfo
                                pi = pis(i)
                                ' A KillItem property that points at this item's business object
                                ' group marks the child row as owned, so the row must be deleted
                                ' as well.
                                If pi.m_DeleteType = PropertyInfo.DeleteTypeEnum.KillItem AndAlso IsInBOGroup(pi.m_BrowseGUID, boi) Then
                                    itemCoupling.Add(pi)
                                    Dim ti As DatabaseTableInfo
                                    ti = ConfigurationInfo.GetTableInfo(pi.m_Table)
                                    Dim basesql As String
                                    If pi.m_DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tGUID Then
                                        ' GUID references are matched through tbw2Items by the
                                        ' item's GUID; other references hold the numeric item id
                                        ' directly.
                                        basesql = "SELECT " & ti.IDColumn & ", " & ti.BOIDColumn & " FROM " & pi.m_Table & " INNER JOIN tbw2Items ON Item_Guid = " & pi.m_Name & " WHERE Item_ID = " & id
                                    Else
                                        basesql = "SELECT " & ti.IDColumn & ", " & ti.BOIDColumn & " FROM " & pi.m_Table & " WHERE " & pi.m_Name & " = " & id
                                    End If
                                    ' Restricting to b.ID keeps rows of other business objects
                                    ' that share the table out of the result.
                                    basesql &= " AND " & ti.BOIDColumn & "=" & b.ID
                                    Dim in1 As String = ""
                                    ' Rows of this child business object already in coll are
                                    ' excluded, so items collected earlier are not fetched again.
                                    For Each de As DictionaryEntry In DeleteInfo.coll
                                        Dim bo2 As BusinessObjectInfo = CType(de.Value, BusinessObjectInfo)
                                        If bo2.ID = b.ID Then
                                            If in1 <> "" Then in1 &= ","
                                            in1 &= CType(de.Key, Long)
                                        End If
                                    Next

                                    If in1 <> "" Then basesql &= " AND " & ti.IDColumn & " NOT IN (" & in1 & ")"
                                    Dim k As String
                                    ' Taken after the Add, so the first owning property gets "1"
                                    ' and the second gets "2", matching the indices read back
                                    ' after execution.
                                    k = CType(itemCoupling.Count, String)
                                    dbs.AddSelect(k, basesql)
                                    ti = Nothing

                                ElseIf pi.m_DeleteType = PropertyInfo.DeleteTypeEnum.KillItem AndAlso IsInBOGroup(pi.m_BrowseGUID, boi) Then

                                    Dim ti As DatabaseTableInfo
                                    ti = ConfigurationInfo.GetTableInfo(pi.m_Table)

                                    Dim basesql As String

                                    If pi.m_DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tGUID Then
                                        basesql = "SELECT " & ti.IDColumn & ", " & ti.BOIDColumn & " FROM " & pi.m_Table & " INNER JOIN tbw2Items ON Item_Guid = " & pi.m_Name & " WHERE Item_ID = " & id
                                    Else
                                        basesql = "SELECT " & ti.IDColumn & ", " & ti.BOIDColumn & " FROM " & pi.m_Table & " WHERE " & pi.m_Name & " = " & id
                                    End If
                                    basesql &= " AND " & ti.BOIDColumn & "=" & b.ID
                                    Dim sb As StringBuilder = New StringBuilder()
                                    Dim in1 As String = ""
                                    For Each de As DictionaryEntry In DeleteInfo.coll
                                        Dim bo2 As BusinessObjectInfo = CType(de.Value, BusinessObjectInfo)
                                        If bo2.ID = b.ID Then
                                            If sb.Length > 0 Then sb.Append(",")
                                            sb.Append(CType(de.Key, Long))
                                        End If
                                    Next
                                    'to check all item that will be deleted, to prevent check failure
                                    For Each de As DictionaryEntry In DeleteInfo.todelHT
                                        Dim boid As Long = CType(de.Value, Long)
                                        If boid = b.ID Then
                                            If sb.Length > 0 Then sb.Append(",")
                                            sb.Append(CType(de.Key, Long))

                                        End If
                                    Next
                                    in1 = sb.ToString

                                    If in1 <> "" Then basesql &= " AND " & ti.IDColumn & " NOT IN (" & in1 & ")"

                                    If Not DeleteInfo.checkstms.ContainsKey(basesql) Then
                                        dbs.AddMark(New Dependency(boi.ID, b.ID))
                                        dbs.AddCheck(CheckType.Empty, basesql)
                                        DeleteInfo.checkstms.Add(basesql, 1)
                                        verif += 1
                                    End If
                                    ti = Nothing

                                ElseIf pi.m_DeleteType = PropertyInfo.DeleteTypeEnum.KillReference AndAlso IsInBOGroup(pi.m_BrowseGUID, boi) Then

                                    Dim ti As DatabaseTableInfo
                                    ti = ConfigurationInfo.GetTableInfo(pi.m_Table)

                                    ' KillReference does not delete the referencing row; it clears
                                    ' the reference column, to NULL, or to 0 when the column does
                                    ' not allow NULL.
                                    Dim clearValue As String = "NULL"
                                    If Not pi.m_AllowNull Then
                                        clearValue = "0"
                                    End If
                                    Dim basesql As String

                                    If pi.m_DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tGUID Then
                                        ' GUID references are always set to NULL, whatever
                                        ' m_AllowNull says.
                                        basesql = "UPDATE " & pi.m_Table & " SET " & pi.m_Name & " = NULL WHERE " & pi.m_Name & " = (SELECT Item_Guid FROM tbw2Items WHERE Item_ID =" & id & ")"
                                    Else
                                        basesql = "UPDATE " & pi.m_Table & " SET " & pi.m_Name & " = " & clearValue & " WHERE " & pi.m_Name & " = " & id
                                    End If

                                    Dim in2 As String = ""
                                    For Each de As DictionaryEntry In DeleteInfo.coll
                                        Dim bo2 As BusinessObjectInfo = CType(de.Value, BusinessObjectInfo)
                                        If bo2.ID = b.ID Then
                                            If in2 <> "" Then in2 &= ","
                                            in2 &= CType(de.Key, Long)
                                        End If
                                    Next
                                    If in2 <> "" Then basesql &= " AND " & ti.IDColumn & " NOT IN (" & in2 & ")"
                                    ' The UPDATE is only recorded, not added to this script, and
                                    ' as a key of refcollstm the same statement reached from
                                    ' several items is kept once. Its NOT IN list reflects coll at
                                    ' this moment, not the final set.
                                    DeleteInfo.refcollstm(basesql) = ""
                                    ti = Nothing

                                End If

                            Next
                        Next

                        If htParentProperties.Count > 0 Then
                            For Each de As DictionaryEntry In htParentProperties
                                ' One SELECT per table, named "Parent_<table>", returning the
                                ' refresh columns of the deleted item's row.
                                dbs.AddSelect("Parent_" & CType(de.Key, String), "SELECT " & CType(de.Value, String) & CType(htParentSelect(de.Key), String))
                            Next
                        End If

                        ' Child business objects can exist without any of their properties
                        ' qualifying, so this second test can still skip executing the script.
                        If itemCoupling.Count = 0 AndAlso verif = 0 AndAlso htParentProperties.Count = 0 Then
                            Exit Sub
                        Else
                            rs = dbs.Execute()
                        End If

                    Finally
                        ' Disposal sits in Finally, so the script is released even when Execute
                        ' throws.
                        If Not dbs Is Nothing Then
                            CType(dbs, IDisposable).Dispose()
                        End If
                    End Try

                    ' Index 0 holds the tree descendants, and 1 to itemCoupling.Count the owned
                    ' children. A result that was not produced, such as "0" when no tree search
                    ' ran, is skipped by the Nothing test.
                    For i = 0 To itemCoupling.Count
                        Dim k As String
                        k = CType(i, String)

                        Dim tb As Table
                        tb = rs.GetTable(k)
                        If Not tb Is Nothing AndAlso tb.RowCount > 0 Then
                            Dim j As Integer
                            For j = 0 To tb.RowCount - 1
                                Dim key As Long
                                key = CType(tb.GetValue(j, 0), Long)
                                Dim boid As Long
                                boid = CType(tb.GetValue(j, 1), Long)
                                If i = 0 Then
                                    ' Tree descendants are flagged in tsnodes so their own
                                    ' recursive call skips a descendant search that this query has
                                    ' already covered.
                                    DeleteInfo.tsnodes(key) = 1
                                End If
                                ' Every row found is handed to DeleteLater in this first pass, so
                                ' the whole set is registered before the second pass recurses into
                                ' any of them.
                                DeleteInfo.DeleteLater(key, boid)
                            Next
                        End If
                    Next

                    For i = 0 To itemCoupling.Count
                        Dim k As String
                        k = CType(i, String)

                        Dim tb As Table
                        tb = rs.GetTable(k)
                        If Not tb Is Nothing AndAlso tb.RowCount > 0 Then
                            Dim j As Integer
                            For j = 0 To tb.RowCount - 1
                                Dim key As Long
                                key = CType(tb.GetValue(j, 0), Long)
                                Dim boid As Long
                                boid = CType(tb.GetValue(j, 1), Long)
                                ' Rows already collected, possibly by an earlier recursion in this
                                ' same loop, are skipped.
                                If Not DeleteInfo.coll.ContainsKey(key) Then
                                    ' The business object comes from the row's BOID column, so
                                    ' each row is collected under its own business object's rules
                                    ' and permissions; a permission failure here aborts the whole
                                    ' collection.
                                    CollectDeleteItem(key, Me.ConfigurationInfo.BusinessObjectInfos.Item(boid), DeleteInfo)
                                End If
                            Next
                        End If
                    Next

                    For i = 0 To boi.PropertyInfos.Count - 1
                        Dim pi As PropertyInfo
                        pi = boi.PropertyInfos(i)
                        If pi.m_UpdateParentBOProperty <> "" Then
                            Throw New NotImplementedException($"Update parent property is obsolete and no longer supported: {pi.Name}, {pi.m_UpdateParentBOProperty}")
                        End If
                        If pi.m_RefreshRelatedItem Then
                            Dim parentID As Long
                            ' Reads the parent id from the "Parent_<table>" result by column name.
                            ' This loop mirrors the one that built those queries, so every flagged
                            ' property has a result.
                            parentID = CType(rs.GetValue("Parent_" & pi.m_Table, pi.m_Name), Long)

                            ' A parent is queued for refresh only when it is set (non-zero), is
                            ' not the item itself and is not being deleted. Entries are keyed by
                            ' the parent id as text, so when several deleted items share a parent,
                            ' the last one recorded wins.
                            If Not DeleteInfo.coll.ContainsKey(parentID) AndAlso parentID <> id AndAlso parentID <> 0 Then
                                DeleteInfo.parentUpdates(parentID.ToString()) = (New ItemUniqueId(parentID, GetItemBOID(parentID)), New ItemUniqueId(id, boi.ID))
                            End If
                        End If
                        pi = Nothing
                    Next

                Finally
                    ' Runs on every path, including early exits and exceptions, so the item is
                    ' listed for OnDeletePerformed and marked finished in delHT with its business
                    ' object ID.
                    DeleteInfo.IDlist.Add(id)
                    DeleteInfo.delHT(id) = boi.ID
                End Try
            End If
        End If

    End Sub

#End Region

#Region " Copy Item "

    ''' <returns>returns a ht with  childItemId[key]= GUID New Copied Child Item</returns>
    Public Function CopyItem(ByVal id As Long, ByVal boi As BusinessObjectInfo, ByVal dbs As DBScript) As Hashtable
        ' ht is only filled by CollectCopyItem. The function returns translationHt, which maps
        ' each copied source item id to the GUID of its new copy. coll receives the Dependency
        ' list that drives the copy.
        Dim ht As New Hashtable
        Dim coll As New ArrayList
        Try
            CollectCopyItem(0, id, boi, ht, coll)
        Catch ex As BW2SecurityException When TypeOf ex.InnerException Is PelriVexException
            ' A permission failure is rethrown with the translated "CopyPermissionDependency"
            ' text. Its [{Parent}] placeholder becomes the business object's caption, or its Code
            ' when the caption is empty.
            Dim bse As BW2SecurityException = ex
            Dim bc As PelriVexException = CType(bse.InnerException, PelriVexException)
            Dim dep As Dependency = CType(bc.Mark, Dependency)
            Dim s As String
            Dim parent As String
            s = m_TranslationCache.GetFieldCurrentCaptionOrKey("CopyPermissionDependency", "")
            parent = m_TranslationCache.GetFieldCurrentCaptionOrKey(ConfigurationInfo.BusinessObjectInfos(dep.Parent).m_CaptionKey, ConfigurationInfo.BusinessObjectInfos(dep.Parent).m_BusinessSolutionGUID)
            If parent = "" Then parent = ConfigurationInfo.BusinessObjectInfos(dep.Parent).Code
            s = Replace(s, "[{Parent}]", parent)
            Throw New PelriVexException("Permission check failed.", s)
        Catch ex As PelriVexException When TypeOf ex.Mark Is Dependency
            ' A dependency failure uses "CopyDependency", falling back to a fixed English
            ' sentence, and fills [{Parent}] and [{Child}] the same way from the Dependency's two
            ' business object IDs.
            Dim dep As Dependency = CType(ex.Mark, Dependency)
            Dim s As String
            Dim parent As String
            Dim child As String
            s = m_TranslationCache.GetFieldCurrentCaptionOrKey("CopyDependency", "")
            If s = "" Then s = "Can't copy: BusinessObject [{Parent}] still referenced by [{Child}]."
            parent = m_TranslationCache.GetFieldCurrentCaptionOrKey(ConfigurationInfo.BusinessObjectInfos(dep.Parent).m_CaptionKey, ConfigurationInfo.BusinessObjectInfos(dep.Parent).m_BusinessSolutionGUID)
            If parent = "" Then parent = ConfigurationInfo.BusinessObjectInfos(dep.Parent).Code
            s = Replace(s, "[{Parent}]", parent)
            child = m_TranslationCache.GetFieldCurrentCaptionOrKey(ConfigurationInfo.BusinessObjectInfos(dep.Child).m_CaptionKey, ConfigurationInfo.BusinessObjectInfos(dep.Child).m_BusinessSolutionGUID)
            If child = "" Then child = ConfigurationInfo.BusinessObjectInfos(dep.Child).Code
            s = Replace(s, "[{Child}]", child)
            Throw New PelriVexException("Dependency check failed.", s)
        End Try
        Dim translationHt As New Hashtable()
        ' itemCoupling collects references that must point at copies; they are resolved only after
        ' every copy is in translationHt.
        Dim itemCoupling As New ArrayList()

        For Each dep As Portal.Dependency In coll


            Dim ibo As BusinessItem
            ' dep.Child is the source item's id; each source is opened and a fresh item of the
            ' same business object is created.
            ibo = Me.Application.OpenItem(dep.Child, OpenStyle.Normal, Nothing)
            Dim ibo1 As BusinessItem
            ibo1 = Me.Application.CreateItem(ibo.BusinessObject.GUID, False)

            For Each p As BusinessProperty In ibo.Properties.GetProperties()
                ' Code-added, read-only and table-less properties are skipped, as are columns
                ' stored in tbw2Items and *_boid columns; the new item keeps its own values for
                ' these.
                If (Not p.AddedByCode AndAlso Not p.m_Info.IsReadOnly AndAlso p.Table <> "" AndAlso Not p.Table.Equals("tbw2items", StringComparison.InvariantCultureIgnoreCase) AndAlso Not p.Name.EndsWith("_boid", StringComparison.InvariantCultureIgnoreCase)) Then
                    ' Plain values and CopyReference references are copied as they are, so a
                    ' CopyReference copy points at the same referenced item as the source.
                    If p.BrowseGUID = "" OrElse p.m_Info.m_CopyType = PropertyInfo.CopyTypeEnum.CopyReference Then

                        ibo1.Properties(p.Name).Value = p.Value
                    ElseIf p.BrowseGUID <> "" AndAlso p.m_Info.m_CopyType = PropertyInfo.CopyTypeEnum.CopyItem Then

                        ' A CopyItem reference is not copied now. The source value, which is the
                        ' referenced item's id, is kept with the new item's GUID, column and
                        ' table. Empty or DBNull values are dropped, leaving the new field as
                        ' CreateItem set it.
                        If p.Value IsNot Nothing AndAlso Not IsDBNull(p.Value) Then
                            itemCoupling.Add(New ResolveStruct(ibo1.BusinessObject, ibo1.GUID, CStr(p.Value), p.Name, p.Table))
                        End If

                    End If
                End If
            Next
            ' Saving only adds statements to the caller's dbs; nothing is written until the caller
            ' executes it.
            ibo1.SaveAndCloseToDBScript(dbs, False)
            ' Hashtable.Add throws if the same source id appears twice in coll.
            translationHt.Add(dep.Child, ibo1.GUID)
        Next

        For Each Field As ResolveStruct In itemCoupling
            Dim parentGuid As String = Field.ParentGuid
            ' Example: a source referencing item 57 gets the copy's GUID if item 57 was copied
            ' too. Otherwise the lookup yields Nothing, which equals "" in VB, so no UPDATE is
            ' queued and the field stays as CreateItem left it.
            Dim childGuid As String = CType(translationHt.Item(CLng(Field.ChildGuid)), String)
            If Not childGuid = "" Then
                ' These UPDATEs are queued after every copy has been saved to dbs, so both GUIDs
                ' belong to items created earlier in the script; the copied row is found by its
                ' <prefix>ID column matching the new parent's item id.
                dbs.AddSQL("UPDATE " & Field.Table & " SET " & Field.Field & "=(SELECT Item_ID FROM tbw2Items WHERE Item_Guid='" & childGuid & "') WHERE " & Me.ConfigurationInfo.GetTableInfo(Field.Table).Prefix & "ID = (SELECT Item_ID FROM tbw2Items WHERE Item_Guid='" & parentGuid & "')")
            End If
        Next
        Return translationHt
    End Function

#End Region

End Class
