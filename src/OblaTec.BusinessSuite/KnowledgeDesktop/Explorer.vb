Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.SystemSolution
Imports Nortavex.BW2Client.Extensions
Imports System.IO
Imports Nortavex.Business.CRM.Documents
Imports Nortavex.ContainerFactory
Imports Nortavex.Utils
Imports Nortavex

Namespace KnowledgeDesktop
    Partial Public Class Explorer
        Inherits ExplorerBase

        Dim m_origViews As Table
        Dim m_currViews As Table
        Private m_BusinessItemCountManager As Nortavex.Business.Common.IBusinessItemCountManager

        ''' <summary>
        ''' Row cap for the tag-folder count query and for AddTagFolders.
        ''' </summary>
        Const tagFoldersCountLimit As Integer = 10000

        Sub New()

            MyBase.New()

        End Sub

        ''' <summary>
        ''' Reloads views from terpViews and rebuilds m_origViews and m_currViews. Identifier nodes
        ''' and expanded views are added before CheckSecurity so they are filtered like stored
        ''' views. UpdateTranslation runs afterwards so every added row gets a caption and a
        ''' picture.
        ''' </summary>
        Public Sub RefreshExplorerData()
            Dim t As Tools.Table

            t = Me.Portal.GetTableNoCacheUpdate("SELECT * FROM terpViews")

            ' Later steps read and write these runtime columns, so they are added when the loaded
            ' table lacks them.
            If Not t.Columns.Exists("RunTimeHide") Then
                t.Columns.Add("RunTimeHide", Global.OblaTec.BW2Global.DataTypeEnum.tInteger)
            End If

            If Not t.Columns.Exists("RunTimeCreateSubStructure") Then
                t.Columns.Add("RunTimeCreateSubStructure", Global.OblaTec.BW2Global.DataTypeEnum.tLong)
            End If

            If Not t.Columns.Exists("View_Caption") Then
                t.Columns.Add("View_Caption", Global.OblaTec.BW2Global.DataTypeEnum.tString)
            End If


            If Not t.Columns.Exists("View_Count") Then
                t.Columns.Add("View_Count", Global.OblaTec.BW2Global.DataTypeEnum.tString)
            End If

            If Not t.Columns.Exists("RunTimeRestrictUpdateTranslation") Then
                t.Columns.Add("RunTimeRestrictUpdateTranslation", Global.OblaTec.BW2Global.DataTypeEnum.tBoolean)
            End If

            ' A failure while adding identifier nodes is logged, and the explorer still loads
            ' without them.
            Try
                If IsMainExplorer() Then

                    AddIdentifierViewNodes(t)

                End If
            Catch ex As Exception
                Portal.Trace.Log(ex, "Failed to add identifier tree nodes to explorer tree", Me)
            End Try

            If IsMainExplorer() Then

                t = ExpandExplorerViews(t)
                CheckSecurity(t)

            End If

            UpdateTranslation(t)

            ' m_origViews is replaced as a whole under the lock, so readers see either the old
            ' table or the new one.
            SyncLock Me
                m_origViews = t
            End SyncLock

            UpdateExplorerData()

        End Sub
        Private Sub AddIdentifierViewNodes(t As Table)
            'Documents
            AddIdentifierViewNodesInner(t, {Business.Constants.DocumentManagement.Objects.Document.Guid},
                                        Business.Constants.DocumentManagement.Views.DocumentIdentifiers.Id,
                                        Business.Constants.DocumentManagement.Objects.Documents.Id,
                                        Business.Constants.DocumentManagement.Registry.ExplorerDocumentIdentifiersNumber.Value)


            'Projects
            AddIdentifierViewNodesInner(t, {Business.Constants.Projects.Objects.Project.Guid, Business.Constants.Projects.Objects.ConstructionProject.Guid},
                                        Business.Constants.Projects.Views.ProjectFolders.Id,
                                        Business.Constants.Projects.Objects.ProjectFoldersOverview.Id,
                                        Business.Constants.Projects.Registry.ExplorerProjectIdentifiersNumber.Value)

            'Product
            AddIdentifierViewNodesInner(t, {Business.Constants.Products.Objects.Product.Guid, Business.Constants.Products.Objects.ExpenseProduct.Guid},
                             Business.Constants.Products.Views.ProductFolders.Id,
                             Business.Constants.Products.Objects.ProductFoldersOverview.Id,
                             Business.Constants.Products.Registry.ExplorerProductIdentifiersNumber.Value)
        End Sub

        Private Function GetIdentifierFilterSql(fieldName As String) As String
            Return fieldName & " IN ([{SQLTemplate.ExplorerTags.SelectByIdentifier}])"
        End Function

        ''' <summary>
        ''' Combines the per-object conditions with OR; for example, two permitted objects give
        ''' "((cond1) OR (cond2))". Returns Nothing when no object is permitted.
        ''' </summary>
        Private Function GetIdentifierSqlWhere(identifierObjectGuids As String()) As String
            identifierObjectGuids = GetIdentifierObjectsWithPermission(identifierObjectGuids)
            Dim result As String

            If identifierObjectGuids.Length = 0 Then
                result = Nothing
            Else
                Dim sql As New Text.StringBuilder("(")
                sql.Append("(").Append(BusinessSuiteBase.GetIdentifierSqlWhere(Nothing, Nothing, identifierObjectGuids(0))).Append(")")

                For i = 1 To identifierObjectGuids.Length - 1
                    sql.Append(" OR (").Append(BusinessSuiteBase.GetIdentifierSqlWhere(Nothing, Nothing, identifierObjectGuids(i))).Append(")")
                Next
                sql.Append(")")

                result = sql.ToString()
            End If

            Return result
        End Function

        Private Function GetIdentifierObjectsWithPermission(identifierObjectGuids As String()) As String()
            'Return only Identifiers for which the user has the permission 
            Dim resultGuids As New List(Of String)

            For Each identifierGuid In identifierObjectGuids

                Dim identifierInfo As OblaTec.BW2Browser.Infos.BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(identifierGuid)

                If Portal.User.HasPermission(identifierInfo.SecurityGroupGUID, Nortavex.ObjectModel.ItemPermission.Read, identifierInfo, Nothing, Me) Then
                    resultGuids.Add(identifierGuid)
                End If

            Next

            Return resultGuids.ToArray()
        End Function

        ''' <summary>
        ''' Adds one tree row per identifier tag. A count below 0 gives no TOP clause, 0 runs a
        ''' query that returns no rows so nothing is added, and e.g. 20 gives " TOP 20".
        ''' </summary>
        Private Sub AddIdentifierViewNodesInner(t As Table, identifierObjectGuids As String(), parentEntryId As Long, viewToOpenId As Long, count As Integer, Optional countObjectId As Long? = Nothing)
            ' Check if BO present then add to explorer

            Dim filterSql = GetIdentifierSqlWhere(identifierObjectGuids)

            ' Nothing means the user may read none of the identifier objects, so no nodes are
            ' added.
            If String.IsNullOrEmpty(filterSql) Then
                Return
            End If

            Dim CaptionFieldName As String = "Caption_Caption" & Portal.User.CurrentLanguage
            Dim toptext As String = String.Empty

            If count >= 0 Then
                toptext = " TOP " & count
            End If

            Dim sql As String = String.Empty

            If count = 0 Then
                sql = "SELECT 1 WHERE 1=0"
            Else
                sql = "[{SQLTemplate.ExplorerTags.SelectIdentifiers}]"
            End If

            Dim parameter As New Generic.Dictionary(Of String, String)
            parameter.Add("runtime_top", toptext)
            ' The [{IDFIELD}] placeholder is bound to terpDimensions.Dimension_ID.
            parameter.Add("runtime_identifiercondition", "(" & filterSql.Replace("[{IDFIELD}]", "terpDimensions.Dimension_ID") & ")")
            sql = ReplaceSQL(sql, False, parameter)

            Dim tbl As Table = MyBase.GetTable(sql)

            If tbl.RowCount = 0 Then Return
            Dim idMap As New Generic.Dictionary(Of String, String)
            idMap("identifier_id") = 0.ToString()


            For i As Integer = 0 To tbl.RowCount - 1
                Dim des_id As Long = CLng(tbl.GetValue(i, "Dimension_ID"))
                Dim des_boid As Long = CLng(tbl.GetValue(i, "Dimension_BOID"))
                Dim parent_des_id As Long = CLng(tbl.GetValue(i, "Dimension_Parent_Dimension_ID"))
                ' Top-level identifiers hang below parentEntryId.
                If parent_des_id = 0 Then parent_des_id = parentEntryId

                Dim picName As String = String.Empty
                If des_boid = Business.Constants.Common.Objects.Tag.Id Then
                    picName = "AdmIdentifier"
                Else
                    picName = "admidentifiermy"
                End If

                idMap("identifier_id") = des_id.ToString()


                t.Rows.Add(1)
                Dim idx As Integer = t.RowCount - 1
                t.SetValue(idx, "View_ID", des_id)
                t.SetValue(idx, "View_BOID", des_boid)
                t.SetValue(idx, "View_Active", 1)
                t.SetValue(idx, "View_BusinessSolution_Guid", "3042c810-6a0a-4aa6-ac7a-eeee4671df8c")
                ' Orders from 10 upward keep the query's row order among siblings.
                t.SetValue(idx, "View_Order", 10 + i)
                t.SetValue(idx, "View_Parent_View_ID", parent_des_id)
                t.SetValue(idx, "View_Overview_BusinessObject_ID", viewToOpenId)
                t.SetValue(idx, "View_Picturename", picName)
                t.SetValue(idx, "View_Caption", CStr(tbl.GetValue(i, CaptionFieldName)))
                ' Keeps the caption read here when UpdateTranslation runs later.
                t.SetValue(idx, "RunTimeRestrictUpdateTranslation", True)

                If countObjectId.HasValue Then
                    ' A non-empty View_CountSQL puts the row under count watch. For Tag and
                    ' PersonalTag rows, RefreshExplorerCountData never runs this text and counts
                    ' them through the tag-folder query instead.
                    t.SetValue(idx, "View_CountSQL", "SELECT 1")
                    t.SetValue(idx, "View_Count_BusinessObject_ID", countObjectId.Value)
                End If

            Next

        End Sub

        ''' <summary>
        ''' Keeps the last row of each View_Id and deletes the earlier ones. It walks backwards so
        ''' deletions do not shift rows not yet visited.
        ''' </summary>
        Protected Sub DeleteDuplicates(t As Table)
            Dim ids As New HashSet(Of Long)

            For i As Integer = t.RowCount - 1 To 0 Step -1
                Dim id As Long = t.GetValueAsInt64(i, "View_Id")
                If ids.Contains(id) Then
                    t.DeleteRow(i)
                Else
                    ids.Add(id)
                End If
            Next

        End Sub

        ''' <summary>
        ''' -1 marks a view for recount on the next ValidateData pass. Only views with View_CountSQL
        ''' are marked.
        ''' </summary>
        Public Sub InvalidateAllCounts()
            SyncLock Me
                If Not m_origViews Is Nothing Then
                    For i As Integer = 0 To m_origViews.RowCount - 1
                        If CStr(m_origViews.GetValue(i, "View_CountSQL")) <> "" Then
                            m_htInvalidatedCounts(CLng(m_origViews.GetValue(i, "View_ID"))) = -1
                        End If
                    Next
                End If
            End SyncLock
        End Sub

        Private m_CountWatchNum As Integer = 0

        ''' <summary>
        ''' Last count per view id; a missing entry reads as 0.
        ''' </summary>
        Private m_htCurrCounts As New Hashtable
        Private m_htCountWatch As New Hashtable
        ''' <summary>
        ''' Pending count values per view id; -1 means recount.
        ''' </summary>
        Private m_htInvalidatedCounts As New Hashtable
        Private m_htCountWatchIDs As New Hashtable

        ''' <summary>
        ''' Applies pending count changes. Each entry of ht maps a view id either to -1, meaning the
        ''' count must be recomputed, or to a count of zero or more reported by the count manager.
        ''' Tag and PersonalTag rows go through the shared tag-folder query, and other rows register
        ''' their own View_CountSQL. The tree is redrawn only when at least one stored count
        ''' actually changed.
        ''' </summary>
        Protected Sub RefreshExplorerCountData(ht As Hashtable)
            ' called once data is not valid anymore
            ' could be called again before ready, but should only call update once (otherwise it will just end up calling update serveral times, with no added value)

            Dim tagFolders As IEnumerable(Of Nortavex.Controls.Explorer.TagFolderInfo) = Nortavex.ContainerFactory.GetItem(Of Nortavex.Controls.Explorer.ITagFolderStructureProvider)().GetTagFolderStructure({Business.Constants.Activities.Objects.Email.Guid}, Nothing, Nothing).GetAwaiter().GetResult()
            ' Counts inbox e-mails that are assigned to the current user, are outside the recycle
            ' bin, match the read subquery template and are related to any item below the e-mail
            ' tag folders. TOP caps the rows at tagFoldersCountLimit. The folder structure above
            ' is awaited synchronously; when reached through ThreadRun, this blocks only the
            ' background refresher thread.
            Dim sqlTagFolder As String = "SELECT TOP " & tagFoldersCountLimit & " Activity_ID, ExpandedStructure_Parent_Item_ID As Tag_ID FROM tbw2ExpandedStructures (NOLOCK) " &
                " INNER JOIN terpItemsAdditionalRelations (NOLOCK) " &
                " ON ItemAdditionalRelation_Related_Item_ID=ExpandedStructure_Child_Item_ID " &
                " INNER JOIN terpActivities (NOLOCK) ON ItemAdditionalRelation_Item_ID=Activity_ID" &
                " WHERE ExpandedStructure_Parent_Item_ID IN (" & String.Join(",", tagFolders.Select(Function(t) t.Id)) & " )" &
                " AND Activity_Status_Dimension_ID = " & Business.Constants.Activities.Dimensions.EmailStatusInbox.Id &
                " AND Activity_AssignedTo_Personnel_ID = " & Portal.User.ID &
                " AND Activity_RecycleBin = 0" &
                " AND [{SQLTemplate.ItemsReads.SubqueryStandard(ColumnPrefix=Activity)}]"

            Dim updateNeeded As Boolean

            Dim tagFolderIds As Dictionary(Of Long, Tuple(Of Integer, Nortavex.Business.Common.BusinessItemCountInfo)) =
                New Dictionary(Of Long, Tuple(Of Integer, Nortavex.Business.Common.BusinessItemCountInfo))
            Dim matrixRow As Dictionary(Of Long, Integer) = New Dictionary(Of Long, Integer)
            Dim processed As New Hashtable

            ' RefreshExplorerData can swap m_origViews from another thread, so the view rows are
            ' read under the lock. The count manager calls below happen outside it.
            SyncLock Me
                For Each o As DictionaryEntry In ht

                    processed(o.Key) = o.Value
                    Dim item_id As Long = CLng(o.Key)
                    Dim row As Integer = m_origViews.GetRowIndex(item_id, "View_ID")

                    If row >= 0 Then

                        Dim boid As Long = CLng(m_origViews.GetValue(row, "View_BOID"))
                        ' Tag rows are collected with their pending value only; their own
                        ' View_CountSQL is never read here.
                        If boid = Business.Constants.Common.Objects.Tag.Id OrElse boid = Business.Constants.Common.Objects.PersonalTag.Id Then
                            matrixRow.Add(item_id, CInt(o.Value))
                        Else

                            Dim sql As String = CStr(m_origViews.GetValue(row, "View_CountSQL"))

                            ' Rows without count SQL are skipped, so a -1 pending for them is
                            ' dropped when ht is cleared below.
                            If Not sql.IsEmpty() Then
                                Dim objectId As Long = m_origViews.GetValueAsInt64(row, "View_Count_BusinessObject_ID")
                                Dim targetBoidGroupMembers As Long() = {objectId}

                                ' When the count object is an object group, the count manager
                                ' receives the member ids instead of the group id.
                                If Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(objectId) Then
                                    targetBoidGroupMembers = Portal.ConfigurationInfo.BusinessObjectGroupInfos(objectId).GetMemberIds().ToArray()
                                End If

                                Dim iteminfo = New Nortavex.Business.Common.BusinessItemCountInfo(ReplaceSQL(sql, True), targetBoidGroupMembers)
                                tagFolderIds.Add(item_id, New Tuple(Of Integer, Nortavex.Business.Common.BusinessItemCountInfo)(CInt(o.Value), iteminfo))
                            End If
                        End If

                    End If

                Next
            End SyncLock

            If Not tagFolderIds.IsEmpty() Then
                For Each key In tagFolderIds.Keys.ToList()
                    ' Only invalidated entries (-1) are registered again. Remove runs before Add,
                    ' so a view that was already registered is replaced rather than added a second
                    ' time.
                    If tagFolderIds(key).Item1 < 0 Then
                        m_BusinessItemCountManager.Remove(key)
                        m_BusinessItemCountManager.Add(key, tagFolderIds(key).Item2)
                    End If
                Next
            End If

            If Not matrixRow.IsEmpty() Then

                Dim removedCounterItemIds As New List(Of Long)

                For Each key In matrixRow.Keys.ToList()
                    ' Invalidated tag rows are gathered first and then registered together under
                    ' one tag-folder query, instead of one query per tag.
                    If matrixRow(key) < 0 Then
                        m_BusinessItemCountManager.Remove(key)
                        removedCounterItemIds.Add(key)
                    End If
                Next

                If Not removedCounterItemIds.IsEmpty() Then
                    Dim iteminfo = New Nortavex.Business.Common.BusinessItemCountInfo(ReplaceSQL(sqlTagFolder, True), {Business.Constants.Activities.Objects.Email.Id})
                    m_BusinessItemCountManager.AddTagFolders(removedCounterItemIds, iteminfo, tagFoldersCountLimit)
                End If

            End If

            updateNeeded = False

            Try
                SyncLock Me
                    If Not tagFolderIds.IsEmpty() Then
                        For Each id As Long In tagFolderIds.Keys
                            ' A missing entry in m_htCurrCounts reads as 0, so a first count of 0
                            ' causes no redraw. Only values of zero or more are stored, so a -1
                            ' never overwrites the last count shown.
                            If tagFolderIds(id).Item1 >= 0 AndAlso CInt(m_htCurrCounts(id)) <> tagFolderIds(id).Item1 Then
                                m_htCurrCounts(id) = tagFolderIds(id).Item1
                                updateNeeded = True
                            End If
                        Next
                    End If

                    If Not matrixRow.IsEmpty() Then
                        For Each id As Long In matrixRow.Keys
                            If matrixRow(id) >= 0 AndAlso CInt(m_htCurrCounts(id)) <> matrixRow(id) Then
                                m_htCurrCounts(id) = matrixRow(id)
                                updateNeeded = True
                            End If
                        Next

                    End If
                    ' ht is m_htInvalidatedCounts. Only entries still holding the value read above
                    ' are removed, so values reported in between stay pending for ValidateData.
                    For Each o As DictionaryEntry In processed
                        If Object.Equals(ht(o.Key), o.Value) Then ht.Remove(o.Key)
                    Next
                End SyncLock
            Catch
            End Try

            ' This runs off the UI thread, so the grid refresh is marshalled to the form with
            ' SafeInvoke.
            If updateNeeded Then
                UpdateExplorerData()
                Dim tgViews As OblaTec.BW2Browser.Controls.TreeGrid = DirectCast(Host.Control("TGViews"), OblaTec.BW2Browser.Controls.TreeGrid)
                Nortavex.Controls.ControlExtensions.SafeInvoke(Of System.Windows.Forms.Form)(Host.GetForm(), Sub(c)
                                                                                                                tgViews.RefreshDataLocal()
                                                                                                            End Sub, True)
            End If

        End Sub

        Public Function CloneExplorerData() As Table
            Dim t As Table = Nothing

            SyncLock Me
                If Not m_origViews Is Nothing Then
                    t = m_origViews.Clone()
                End If
            End SyncLock

            Return t
        End Function

        ''' <summary>
        ''' Derives m_currViews, the table the grid shows, from a clone of m_origViews, which stays
        ''' unfiltered. RefreshExplorerData must have run at least once.
        ''' </summary>
        Public Sub UpdateExplorerData()
            Dim t As Table

            SyncLock Me
                t = m_origViews.Clone()
            End SyncLock

            If IsMainExplorer() Then
                ' In the main explorer, sub structure rows are removed except the sub structure's
                ' root, whose RunTimeCreateSubStructure equals its own View_ID. The rest is served
                ' through GetExplorerDataSubstructure.
                For i As Integer = t.RowCount - 1 To 0 Step -1
                    If CLng(t.GetValue(i, "RunTimeCreateSubStructure")) <> CLng(0) Then
                        If CLng(t.GetValue(i, "RunTimeCreateSubStructure")) <> CLng(t.GetValue(i, "View_ID")) Then
                            t.DeleteRow(i)
                        End If
                    End If
                Next
            End If

            If IsMainExplorer() Then
                ' The module filter runs on the clone, so changing SelectedExplorerModuleID needs
                ' no reload.
                CheckSecurity(t, SelectedExplorerModuleID)
                OnBeforeRefreshingViewData(t)
            End If

            ' View_Count is filled before the table is published to m_currViews.
            ViewCountWatchSet("TGViews", t)

            SyncLock Me
                m_currViews = t
            End SyncLock

            OnRefreshExplorer()

            Try
                ' Exceptions from event handlers are swallowed so that a failing subscriber cannot
                ' stop the refresh.
                RaiseEvent StuctureUpdated(Me)
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Returns the rows tagged with subStructID, including the root that carries its own id.
        ''' Outside the main explorer, the whole checked table is returned.
        ''' </summary>
        Public Function GetExplorerDataSubstructure(subStructID As Long) As Table
            Dim t As Table
            SyncLock Me
                t = m_origViews.Clone()
            End SyncLock

            CheckSecurity(t)

            If IsMainExplorer() Then
                For i As Integer = t.RowCount - 1 To 0 Step -1
                    If CLng(t.GetValue(i, "RunTimeCreateSubStructure")) <> subStructID Then
                        t.DeleteRow(i)
                    End If
                Next
            End If

            Return t
        End Function

        ''' <summary>
        ''' Adds the rows produced by each view's View_Expand_NodesSQL, running all expand queries
        ''' as one batch. When View_Expand_BusinessObject_ID equals the anchor's View_BOID, the
        ''' result lists existing views that are copied under the anchor; otherwise every result row
        ''' becomes a new child view. An exception is logged and the rows added up to that point are
        ''' kept.
        ''' </summary>
        Protected Function ExpandExplorerViews(t As Table) As Table

            Try

                ' The array is sized for every row expanding and trimmed to count below. rowMap
                ' maps a query index back to its anchor row.
                Dim sqls(t.RowCount - 1) As String
                Dim rowMap As New Hashtable
                Dim idMap As New Hashtable
                Dim countMap As New Hashtable
                Dim count As Integer

                For i As Integer = 0 To t.RowCount - 1

                    Dim sql As String = CStr(t.GetValue(i, "View_Expand_NodesSQL"))

                    If sql <> "" Then

                        sqls(count) = ReplaceSQL(sql, True)

                        rowMap(count) = i

                        count += 1

                    End If

                Next

                ' With no expand SQL at all, the table returns before the sort at the end and
                ' keeps its loaded order.
                If count = 0 Then Return t

                ReDim Preserve sqls(count - 1)

                ' Collision ids count up from MaxValue - 10000. In a Long column, the first
                ' repeated id becomes Long.MaxValue - 10000 and the second Long.MaxValue - 9999;
                ' in an Integer column, the first is 2147473647.
                Dim idMapCounter As Integer = -10000

                Dim tables() As Table = Portal.GetTablesNoCacheUpdate(sqls)

                ' Write cursor for new rows. It starts at the old end of the table and advances
                ' once per expanded row.
                Dim orig_row_count As Integer = t.RowCount


                For i As Integer = 0 To count - 1 ' each expanded node
                    If Not tables(i) Is Nothing AndAlso tables(i).RowCount > 0 Then

                        Dim n As Table = tables(i) 'current node
                        Dim r As Integer = CInt(rowMap(i)) 'row of current node

                        Dim id As Object = t.GetValue(r, "View_ID") ' current node item
                        ' idMap holds only anchor ids and ids already written by expansion, so
                        ' only those count as repeats.
                        idMap(id) = 1
                        Dim expandBoid = t.GetValue(r, "View_BOID")
                        Dim overviewBoid = t.GetValue(r, "View_Overview_BusinessObject_ID")
                        Dim expandCbo = t.GetValue(r, "View_Expand_BusinessObject_ID")
                        Dim expandCsql As String = CStr(t.GetValue(r, "View_Expand_CountSQL"))


                        ' Self-expansion: the result rows name existing views, which are copied in
                        ' the countMap pass below.
                        If CLng(expandCbo) = CLng(expandBoid) Then

                            countMap(id) = tables(i)

                        Else
                            ' Space for all result rows is reserved up front and then filled
                            ' through orig_row_count.
                            t.Rows.Add(n.RowCount)
                            For j As Integer = 0 To n.RowCount - 1

                                'should normally have no conflict, but clients may still collide with styles -> prevent that
                                Dim orig_id As Long = CLng(n.GetValue(j, "View_ID"))
                                Dim new_id As Long = orig_id
                                If idMap.ContainsKey(orig_id) Then
                                    'repeated style
                                    Dim seed As Long = Long.MaxValue
                                    If t.Columns.Column("View_ID").DataType <> Global.OblaTec.BW2Global.DataTypeEnum.tLong Then
                                        seed = Integer.MaxValue
                                    End If
                                    seed += idMapCounter 'to minimize danger of conflict with other views
                                    new_id = seed
                                    idMapCounter += 1


                                    t.SetValue(orig_row_count, "View_ID", new_id)

                                Else
                                    t.SetValue(orig_row_count, "View_ID", orig_id)
                                    idMap(orig_id) = 1
                                End If


                                If n.Columns.Exists("View_Open_Item_ID") Then t.SetValue(orig_row_count, "View_Open_Item_ID", n.GetValue(j, "View_Open_Item_ID"))
                                If n.Columns.Exists("View_BOID") Then t.SetValue(orig_row_count, "View_BOID", n.GetValue(j, "View_BOID"))
                                ' View_Open_BusinessObject_ID is applied after View_Open_BOID and
                                ' wins when both exist. If neither gives a value, the anchor's
                                ' expand object is used.
                                If n.Columns.Exists("View_Open_BOID") Then t.SetValue(orig_row_count, "View_Overview_BusinessObject_ID", n.GetValue(j, "View_Open_BOID"))
                                If n.Columns.Exists("View_Order") Then t.SetValue(orig_row_count, "View_Order", n.GetValue(j, "View_Order"))
                                If n.Columns.Exists("View_Open_BusinessObject_ID") Then t.SetValue(orig_row_count, "View_Overview_BusinessObject_ID", n.GetValue(j, "View_Open_BusinessObject_ID"))
                                If CLng(t.GetValue(orig_row_count, "View_Overview_BusinessObject_ID")) = 0 Then t.SetValue(orig_row_count, "View_Overview_BusinessObject_ID", expandCbo)

                                ' The count object defaults to the overview object unless the
                                ' provider row supplies View_Expand_Count_BusinessObject_ID.
                                Dim countBoid As Long = CLng(t.GetValue(orig_row_count, "View_Overview_BusinessObject_ID"))
                                If n.Columns.Exists("View_Expand_Count_BusinessObject_ID") Then
                                    countBoid = CLng(n.GetValue(j, "View_Expand_Count_BusinessObject_ID"))
                                End If
                                t.SetValue(orig_row_count, "View_Count_BusinessObject_ID", countBoid)

                                t.SetValue(orig_row_count, "View_Active", True)

                                Dim pic As String = ""
                                If n.Columns.Exists("View_Picturename") Then
                                    pic = CStr(n.GetValue(j, "View_Picturename"))
                                End If
                                ' A picture id from the provider overrides a picture name. An
                                ' empty result falls back to the open item's picture, then to the
                                ' overview object's.
                                If n.Columns.Exists("View_Picture_ID") Then
                                    pic = Portal.Cache.GetItemTextPictureName(CLng(n.GetValue(j, "View_Picture_ID")))
                                End If

                                If pic = "" Then
                                    pic = Portal.Cache.GetItemTextPictureName(CLng(t.GetValue(orig_row_count, "View_Open_Item_ID")))
                                End If
                                If pic = "" Then
                                    pic = Portal.Cache.GetItemTextPictureName(CLng(t.GetValue(orig_row_count, "View_Overview_BusinessObject_ID")))
                                End If

                                t.SetValue(orig_row_count, "View_Picturename", pic)

                                Dim cap As String = ""
                                If n.Columns.Exists("View_Caption") Then
                                    cap = CStr(n.GetValue(j, "View_Caption"))
                                End If
                                ' Same precedence for the caption: caption id over caption text,
                                ' then the open item, then the overview object.
                                If n.Columns.Exists("View_Caption_ID") Then
                                    cap = Portal.Cache.GetItemTextMedium(CLng(n.GetValue(j, "View_Caption_ID")))
                                End If

                                If cap = "" Then
                                    cap = Portal.Cache.GetItemTextMedium(CLng(t.GetValue(orig_row_count, "View_Open_Item_ID")))
                                End If
                                If cap = "" Then
                                    cap = Portal.Cache.GetItemTextMedium(CLng(t.GetValue(orig_row_count, "View_Overview_BusinessObject_ID")))
                                End If

                                t.SetValue(orig_row_count, "View_Caption", cap)

                                Dim pid As Long = 0
                                If n.Columns.Exists("View_Parent_View_ID") Then
                                    pid = CLng(n.GetValue(j, "View_Parent_View_ID"))
                                End If
                                If pid = 0 Then pid = CLng(id) 'no provider ID -> attach to anchor view

                                t.SetValue(orig_row_count, "View_Parent_View_ID", pid)


                                'adapt expandCsql
                                Dim sql As String = expandCsql
                                ' Placeholders are replaced regardless of case. Both id
                                ' placeholders take the id from the provider row, not a remapped
                                ' collision id, and both BOID placeholders take the row's
                                ' View_BOID.
                                sql = Replace(sql, "[{Expanded.View_ID}]", CStr(n.GetValue(j, "View_ID")), Compare:=CompareMethod.Text)
                                sql = Replace(sql, "[{Expanded.View_BOID}]", CStr(t.GetValue(orig_row_count, "View_BOID")), Compare:=CompareMethod.Text)
                                sql = Replace(sql, "[{Expanded.Item_ID}]", CStr(n.GetValue(j, "View_ID")), Compare:=CompareMethod.Text)
                                sql = Replace(sql, "[{Expanded.Item_BOID}]", CStr(t.GetValue(orig_row_count, "View_BOID")), Compare:=CompareMethod.Text)
                                t.SetValue(orig_row_count, "View_CountSQL", sql)

                                orig_row_count += 1
                            Next
                        End If

                        n = Nothing
                    End If
                Next


                ' For each self-expanding anchor still in the table, every listed view found in t
                ' is copied column by column under the anchor. A copy's id is MaxValue minus the
                ' row count after adding it, e.g. Long.MaxValue - 250 when the table has just
                ' reached 250 rows, so every copy gets a different id.
                For Each de As DictionaryEntry In countMap
                    Dim id As Long = CLng(de.Key)
                    Dim i As Integer = t.GetRowIndex(id, "View_ID")

                    If i >= 0 Then
                        Dim n As Table = CType(de.Value, Table)
                        For j As Integer = 0 To n.RowCount - 1
                            Dim nr As Integer = t.GetRowIndex(n.GetValue(j, "View_ID"), "View_ID")
                            If nr >= 0 Then
                                Dim ni As Integer = t.RowCount
                                t.Rows.Add(1)
                                For c As Integer = 0 To t.Columns.Count - 1
                                    t.SetValue(ni, c, t.GetValue(nr, c))
                                Next

                                Dim new_id = Long.MaxValue
                                If t.Columns.Column("View_ID").DataType <> Global.OblaTec.BW2Global.DataTypeEnum.tLong Then
                                    new_id = Integer.MaxValue
                                End If

                                t.SetValue(ni, "View_ID", new_id - t.RowCount)
                                t.SetValue(ni, "View_Parent_View_ID", de.Key)
                                t.SetValue(ni, "View_Active", True)
                            End If
                        Next
                    End If
                Next

            Catch ex As Exception
                Portal.Trace.Log(ex)
            End Try

            ' Rows are ordered by View_Order, with ties broken by View_Caption.
            t.SortIndexes.Clear()
            t.SortIndexes.Add("View_Order")
            t.SortIndexes.Add("View_Caption")

            t.SortIndexes.Sort()

            Return t
        End Function


        ''' <summary>
        ''' Takes no lock itself; ViewCountWatchSet calls it inside its lock. m_CountWatchNum counts
        ''' every entry added, repeats included.
        ''' </summary>
        Public Sub ViewCountWatchAdd(target As String, view_id As Long)

            Dim ar As ArrayList = CType(m_htCountWatch(target), ArrayList)

            If ar Is Nothing Then
                ar = New ArrayList
                m_htCountWatch(target) = ar
            End If

            ar.Add(view_id)

            m_CountWatchNum += 1

            Dim h As Hashtable = CType(m_htCountWatchIDs(view_id), Hashtable)

            If h Is Nothing Then
                h = New Hashtable
                m_htCountWatchIDs(view_id) = h
            End If

            h(target) = 1

        End Sub

        ''' <summary>
        ''' Rebuilds the watch list for target from t and writes each row's View_Count text.
        ''' </summary>
        Public Sub ViewCountWatchSet(target As String, t As Table)
            SyncLock Me

                ' This must run before ViewCountWatchClear. A view this target does not watch yet
                ' gets -1 so it is counted fresh; after the clear, every view would look new.
                For i As Integer = 0 To t.RowCount - 1
                    If CStr(t.GetValue(i, "View_CountSQL")) <> "" Then
                        Dim view_id As Long = CLng(t.GetValue(i, "View_ID"))

                        Dim h As Hashtable = CType(m_htCountWatchIDs(view_id), Hashtable)

                        If h Is Nothing OrElse Not h.ContainsKey(target) Then
                            m_htInvalidatedCounts(view_id) = -1 'new count for new view
                        End If
                    End If

                Next

                ViewCountWatchClear(target)


                For i As Integer = 0 To t.RowCount - 1

                    Dim txt As String = ""

                    If CStr(t.GetValue(i, "View_CountSQL")) <> "" Then

                        Dim view_id As Long = CLng(t.GetValue(i, "View_ID"))

                        ViewCountWatchAdd(target, view_id)

                        Dim ival As Integer = CInt(m_htCurrCounts(view_id))

                        ' Only positive counts are shown; e.g. 12 gives "(12)". Zero, a missing
                        ' entry and the -1 marker leave the cell empty.
                        If ival > 0 Then
                            txt = "(" & CStr(ival) & ")"
                        ElseIf ival = Integer.MaxValue Then
                            txt = "(?)"
                        Else
                            txt = ""
                        End If

                    End If

                    t.SetValue(i, "View_Count", txt)
                Next

            End SyncLock
        End Sub

        ''' <summary>
        ''' m_CountWatchNum drops by the number of entries removed.
        ''' </summary>
        Public Sub ViewCountWatchClear(target As String)

            Dim ar As ArrayList = CType(m_htCountWatch(target), ArrayList)

            If Not ar Is Nothing Then
                m_CountWatchNum -= ar.Count

                For Each view_id As Long In ar
                    Dim h As Hashtable = CType(m_htCountWatchIDs(view_id), Hashtable)
                    If Not h Is Nothing Then
                        h.Remove(target)
                    End If
                Next

                ar.Clear()
            End If

            m_htCountWatch.Remove(target)
        End Sub

        Protected Function GetViewCountWatch(target As String) As ArrayList
            Return CType(m_htCountWatch(target), ArrayList)
        End Function

        Public Sub InvalidateCount(view_id As Long, value As Integer)
            SyncLock Me
                m_htInvalidatedCounts(view_id) = value
            End SyncLock
        End Sub

        Private m_thread As Threading.Thread

        ''' <summary>
        ''' Polls every 200 ms until OnHide sets m_thread to Nothing. Exceptions are swallowed so
        ''' one failed pass does not end the loop.
        ''' </summary>
        Private Sub ThreadRun()
            Do While Not m_thread Is Nothing
                Try
                    ValidateData()
                Catch ex As Exception

                End Try
                Threading.Thread.Sleep(200)
            Loop
        End Sub

        Protected Overrides Sub OnHide()
            MyBase.OnHide()
            m_thread = Nothing
        End Sub

        Protected Sub ValidateData()
            ' The flag is reset before the rebuild, so a change reported during
            ' RefreshExplorerData triggers another pass.
            If NeedsRefresh Then
                NeedsRefresh = False
                RefreshExplorerData()
            End If

            If m_htInvalidatedCounts.Count > 0 Then

                RefreshExplorerCountData(m_htInvalidatedCounts)

            End If
        End Sub
        ''' <summary>
        ''' Setting the module filter rebuilds the shown views at once from m_origViews, without
        ''' reloading.
        ''' </summary>
        Public Property SelectedExplorerModuleID() As Long
            Get

                Return m_ExplorerViewFilterID
            End Get
            Set(value As Long)
                m_ExplorerViewFilterID = value
                Me.UpdateExplorerData()
            End Set
        End Property

        Private m_moduleVisibility As New Hashtable

        ''' <summary>
        ''' Default property: True means visible. Only hidden ids are stored, so unknown ids count
        ''' as visible. Setting it flags a full refresh.
        ''' </summary>
        Default Public Overridable Property ViewVisibility(view_id As Long) As Boolean
            Get
                Return Not CBool(m_moduleVisibility(view_id))
            End Get
            Set(value As Boolean)
                If Not value Then
                    m_moduleVisibility(view_id) = True
                Else
                    m_moduleVisibility.Remove(view_id)
                End If
                NeedsRefresh = True
            End Set
        End Property

        Event FavoriteAdded(ItemID As Long, boi As Infos.BusinessObjectInfo)
        Event FavoriteRemoved(ItemID As Long, boi As Infos.BusinessObjectInfo)
        Event FavoriteUpdateComplete()
        Event StuctureUpdated(sender As Explorer)

        Public Delegate Sub ProcessPickupFileDelegate(filepath As String)

        Private WithEvents m_App As Application
        Private WithEvents m_Portal As OblaTec.BW2Browser.Portal

        Property NeedsRefresh As Boolean = True
        Private m_ReminderNeedsRefresh As Boolean = True

        ''' <summary>
        ''' Types whose creation or update triggers a reminder reload.
        ''' </summary>
        Private ObjectsSupportRemindersBoid As New HashSet(Of Long)(New Long() {
                                                               Business.Constants.Activities.Objects.Appointment.Id,
                                                               Business.Constants.Activities.Objects.Task.Id,
                                                               Business.Constants.Activities.Objects.TelephoneCall.Id})

        ''' <summary>
        ''' The reminder timer is created disabled; OnVisibleChanged enables it on the first show.
        ''' </summary>
        Protected Overrides Sub OnCreate()

            Me.Application.FileManager.AttachmentManager = New Documents.DocumentAttachmentManager(Me.Portal)
            MyBase.OnCreate()

            m_App = Application
            m_Portal = Portal

            MailBee.Global.LicenseKey = "YOUR-MAILBEE-LICENSE-KEY"

            InitMailNotification()

            m_BusinessItemCountManager = ContainerFactory.GetItem(Of Business.Common.IBusinessItemCountManager)
            m_BusinessItemCountManager.Init()

            ' Both events go to CountChanged, and OnDispose removes the same handlers.
            AddHandler m_BusinessItemCountManager.OnExplorerViewCountChanged, AddressOf Me.CountChanged
            AddHandler m_BusinessItemCountManager.OnTagFolderCountChanged, AddressOf Me.CountChanged

            m_ReminderTimer = New System.Windows.Forms.Timer()
            m_ReminderTimer.Interval = 1000
        End Sub

        ''' <summary>
        ''' Non-numeric keys are ignored. The value is either a new count or -1 for a recount.
        ''' </summary>
        Private Sub CountChanged(key As Object, args As Nortavex.Business.Common.CountChangedEventArgs)

            If Microsoft.VisualBasic.IsNumeric(key) Then
                InvalidateCount(CLng(key), args.Count)
            End If


            Return
        End Sub

        Protected Overrides Sub OnLayoutComplete()
            MyBase.OnLayoutComplete()

            Try
                DisposeEMailFileWatcher()
                ' Only the main, interactive explorer watches the pickup directory.
                If IsMainExplorer() AndAlso Application.Interactive AndAlso IsEmailIntegrationActive() AndAlso EMailIntegration.IsIntegrationPresent() Then
                    Dim mailFileDir = Tools.EMailIntegration.GetEnsuredMailFileDirectory()
                    If Not IsNothing(mailFileDir) AndAlso Directory.Exists(mailFileDir) Then
                        ' Leftover pickup files found at startup are passed to deletion, not
                        ' processed; DeleteMailToFileWithAttachments acts only on the exact
                        ' extension ".mailto".
                        For Each ft As String In {"*.mailto", "*.primeref", "*.ical"}
                            For Each mailToName As String In Directory.GetFiles(mailFileDir, ft)
                                Try
                                    Dim mailToFile = New FileInfo(mailToName)
                                    If mailToFile.Exists Then
                                        DeleteMailToFileWithAttachments(mailToFile, ".mailto")
                                    End If
                                Catch
                                End Try
                            Next
                        Next
                        ' Only Changed events are handled; the handler dispatches files by
                        ' extension.
                        m_EMailFileWatcher = New FileSystemWatcher(mailFileDir)
                        m_EMailFileWatcher.EnableRaisingEvents = True
                        AddHandler m_EMailFileWatcher.Changed, AddressOf m_EMailFileWatcher_OnChanged
                    End If
                End If
            Catch ex As Exception
                Portal.Trace.Log(ex, Me)
            End Try
        End Sub

        ''' <summary>
        ''' If the base does not cancel, documents checked out by this user on this machine either
        ''' block closing or ask first, depending on a registry switch.
        ''' </summary>
        Protected Overrides Sub OnClosing(ByRef cancel As Boolean)
            DisposeReminderHandling()
            MyBase.OnClosing(cancel)
            If Not cancel Then
                Dim docCheckCount As Integer = CInt(Portal.GetSQLValue("SELECT COUNT(*) FROM terpDocuments WHERE Document_RecycleBin=0 AND Document_Lock_User_ID=" & Portal.User.ID _
                                                            & " AND Document_Lock_Computer LIKE " & TextConverter.EscapeSqlLIKE(Environment.MachineName)))
                If docCheckCount > 0 Then
                    Dim dictParam As IDictionary = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
                    dictParam("Count") = docCheckCount
                    Dim docCheckMsg As String = "CheckedOutDocument"
                    ' Plural message key: 1 document gives "WarningCheckedOutDocument", 3 give
                    ' "WarningCheckedOutDocuments".
                    If docCheckCount > 1 Then docCheckMsg = docCheckMsg & "s"
                    If Portal.RegistryEntryBoolean("575a42b0-0eff-458b-b566-4dec904ca924") Then
                        MsgBox("Error" & docCheckMsg, "Prime", OblaTec.BW2Browser.Forms.MessageBoxStyle.Exclamation, OblaTec.BW2Browser.Forms.MessageBoxButtonStyle.OKOnly, dictParam)
                        cancel = True
                    Else
                        ' Answering Yes keeps the application open.
                        If MsgBox("Warning" & docCheckMsg, "Prime", OblaTec.BW2Browser.Forms.MessageBoxStyle.Exclamation, OblaTec.BW2Browser.Forms.MessageBoxButtonStyle.YesNo, dictParam) = OblaTec.BW2Browser.Forms.MessageBoxButton.Yes Then
                            cancel = True
                        End If
                    End If
                End If
            End If
        End Sub
        ''' <summary>
        ''' Setting the WithEvents fields to Nothing detaches their Handles handlers, so no further
        ''' item or server events reach this explorer.
        ''' </summary>
        Protected Overrides Sub OnClose(ByRef cancel As Boolean)
            MyBase.OnClose(cancel)
            If Not cancel Then
                If Not m_AsyncReminderLoader Is Nothing Then
                    m_AsyncReminderLoader.Dispose()
                End If

                m_App = Nothing
                m_Portal = Nothing
                DisposeEMailFileWatcher()

                DisposeMailNotification()
            End If
        End Sub

        Protected Overrides Sub OnDispose()
            m_ReminderTimer.Enabled = False
            m_ReminderTimer.Dispose()

            m_ReminderTimer = Nothing

            m_NotifyIcon.Dispose()
            m_NotifyIcon = Nothing

            DisposeEMailFileWatcher()

            If Not m_BusinessItemCountManager Is Nothing Then
                RemoveHandler m_BusinessItemCountManager.OnExplorerViewCountChanged, AddressOf Me.CountChanged
                RemoveHandler m_BusinessItemCountManager.OnTagFolderCountChanged, AddressOf Me.CountChanged
                m_BusinessItemCountManager = Nothing
            End If

            MyBase.OnDispose()
        End Sub

        Private Sub m_App_Logoff() Handles m_App.Logoff
            DisposeMailNotification()
        End Sub

        ''' <summary>
        ''' View and security-relevant creations return early, so NotifyOnIncomingEmail runs only
        ''' for other objects.
        ''' </summary>
        Private Sub m_App_ItemCreated(ItemID As Long, boi As Infos.BusinessObjectInfo) Handles m_App.ItemCreated
            If boi.ID = Business.Constants.Common.Objects.View.Id Then
                NeedsRefresh = True
                Return
            End If

            If Portal.IsSecurityRelevant(boi) Then
                NeedsRefresh = True
                Return
            End If

            If IsRelevantForRefresh(ItemID, boi, False, 0, String.Empty) Then
                NeedsRefresh = True
            End If

            NotifyOnIncomingEmail(ItemID, boi)

        End Sub

        ''' <summary>
        ''' Tray notification is raised only for unread e-mails or calendar mails that are assigned
        ''' to the current user, are outside the recycle bin and carry the inbox icon.
        ''' </summary>
        Private Sub NotifyOnIncomingEmail(ByVal ItemID As Long, ByVal boi As Infos.BusinessObjectInfo)
            If boi.GUID = m_EmailBOGUID OrElse boi.GUID = m_CalendarMailBOGUID Then
                If Not m_Portal.IsItemRead(ItemID) Then

                    Dim iconId = CLng(Me.GetSQLValue("SELECT Activity_Icon_Dimension_ID FROM terpActivities WHERE Activity_ID=" & ItemID & " AND Activity_RecycleBin=0" & " AND Activity_AssignedTo_Personnel_ID=" & Portal.User.ID))

                    If iconId = Business.Constants.Activities.Dimensions.EmailIconInbox.Id Then
                        m_UnreadList(ItemID) = True
                        m_LastID.Add(ItemID)
                        ' RefreshUnreads consumes the sound flag, so each notification plays at
                        ' most one sound.
                        m_PlayMailSound = True
                        PreviewActivity(ItemID, boi)
                        RefreshUnreads()
                    End If

                End If

            End If
        End Sub

        Private Sub m_App_ItemUpdated(ItemID As Long, boi As Infos.BusinessObjectInfo) Handles m_App.ItemUpdated
            If boi.ID = Business.Constants.Common.Objects.View.Id Then
                NeedsRefresh = True
                Return
            End If

            If Portal.IsSecurityRelevant(boi) Then
                Return
            End If

            SyncLock Me
                If m_origViews Is Nothing Then
                    Return
                End If

                Dim boid As Long = 0
                Dim iRow As Integer = m_origViews.GetRowIndex(ItemID, "View_ID")

                If iRow >= 0 Then

                    boid = m_origViews.GetValueAsInt64(iRow, "View_BOID")

                End If

                '------------Avoid update explorers when rename another e.g tags.

                Dim parentId = 0L
                Dim caption = String.Empty

                ' Views that are not tags always trigger a refresh. Tag rows trigger one only when
                ' their parent or caption changed.
                If boid <> 0 Then
                    If Not tagsBoids.Contains(boid) Then
                        NeedsRefresh = True
                        Return
                    Else
                        parentId = m_origViews.GetValueAsInt64(iRow, "View_Parent_View_ID")
                        Dim parentRow As Integer = m_origViews.GetRowIndex(parentId, "View_ID")
                        Dim parent_boid As Long = m_origViews.GetValueAsInt64(parentRow, "View_BOID")
                        ' Tags whose parent is not a tag were placed below a fixed entry by
                        ' AddIdentifierViewNodesInner and have parent 0 in the dimension table, so
                        ' 0 is what gets compared.
                        If Not tagsBoids.Contains(parent_boid) Then
                            parentId = 0L
                        End If
                        caption = m_origViews.GetValueAsString(iRow, "View_Caption")
                    End If
                End If
                '-------------------------
                If IsRelevantForRefresh(ItemID, boi, boid <> 0, parentId, caption) Then
                    NeedsRefresh = True
                End If

            End SyncLock
        End Sub
        Private Sub m_App_ItemDelete(ItemID As Long, boi As Infos.BusinessObjectInfo) Handles m_App.ItemDelete
            If boi.ID = Business.Constants.Common.Objects.View.Id Then
                NeedsRefresh = True
                Return
            End If
            ' The unread tracking is updated before the security check, so a deleted mail leaves
            ' the tray count even when the method returns early.
            If m_UnreadList.ContainsKey(ItemID) Then
                m_UnreadList.Remove(ItemID)
                m_LastID.Remove(ItemID)
                RefreshUnreads()
            End If
            If Portal.IsSecurityRelevant(boi) Then
                NeedsRefresh = True
                Return
            End If

            If IsRelevantForDelete(ItemID, boi) Then
                NeedsRefresh = True
            End If
        End Sub

        Dim m_RefreshCache As Boolean = False

        Dim m_seUpdate As Long = 0
        Dim m_seComplete As Long = 0
        Dim m_seNotified As Long = 0

        Private ReadOnly tagsBoids As Long() = {Business.Constants.Common.Objects.PersonalTag.Id, Business.Constants.Common.Objects.Tag.Id}
        Private ReadOnly relevantForRefreshBOIds As Long() = {Business.Constants.Common.Objects.View.Id, Business.Constants.Common.Objects.ViewFilter.Id}

        Private Sub m_Portal_ServerEventUpdateComplete() Handles m_Portal.ServerEventUpdateComplete
            m_seComplete = m_seUpdate
        End Sub

        Private Sub m_App_CacheUpdateComplete() Handles m_App.CacheUpdateComplete
            m_seComplete = m_seUpdate
        End Sub

        Private Sub m_App_CacheChanged(ItemID As Long, boi As Infos.BusinessObjectInfo, delete As Boolean) Handles m_App.CacheChanged

            If boi.ID = Business.Constants.Common.Objects.View.Id Then NeedsRefresh = True

        End Sub

        ''' <summary>
        ''' Cache server events invalidate every count at once.
        ''' </summary>
        Private Sub m_Portal_ServerEvent(se As Global.OblaTec.BW2Global.ServerEvent) Handles m_Portal.ServerEvent
            If se.ServerEvent_Type_ID = 4096 Then 'TPelriVexEventTypeCache 
                InvalidateAllCounts()
            End If
        End Sub


        ''' <summary>
        ''' Changes to the current user's own item defer a cache update until the server event batch
        ''' completes.
        ''' </summary>
        Protected Overrides Sub OnServerEventItemUpdated(ItemID As Long, boi As Infos.BusinessObjectInfo)

            If ItemID = Portal.User.ID Then
                m_RefreshCache = True
            End If

        End Sub

        Protected Overrides Sub OnServerEventUpdateComplete()
            If m_RefreshCache Then
                m_RefreshCache = False
                Portal.UpdateCache()
                CheckReadOnly()
            End If

        End Sub


        Dim m_StartingUp As Boolean = True

        ''' <summary>
        ''' The first show ends the startup phase; PreviewActivity popups and the reminder timer
        ''' start only then.
        ''' </summary>
        Protected Overrides Sub OnVisibleChanged(visible As Boolean)
            If visible Then
                m_StartingUp = False
                m_ReminderTimer.Enabled = True
            End If
        End Sub

        Protected Overrides Sub OnLayout()
            ' The caption is read before the base layout and restored for secondary explorers, so
            ' they keep it.
            Dim cap As String = Host.CurrentCaption

            FillStatusBar()
            MyBase.OnLayout()

            Dim treegrids = Me.Host.GetControls().OfType(Of OblaTec.BW2Browser.Controls.TreeGrid)
            For Each grid As OblaTec.BW2Browser.Controls.TreeGrid In treegrids
                grid.SetAlternatingRowBrushColor(System.Drawing.Color.Empty)
            Next

            If Not IsMainExplorer() Then
                Host.CurrentCaption = cap
            End If

            If Portal.User.IsInRole("e9454279-6ebb-4c73-86db-0e23515a124c") Then
                For Each boi In Portal.ConfigurationInfo.BusinessObjectInfos
                    If boi.Invalid Then
                        Host.AddHistoryEntry(boi.GUID, "Invalid BusinessObject " & boi.CurrentCaption, "msgbox1", boi.ID, "", False, 0, boi.ID)
                    End If
                Next
            End If


            RefreshExplorerData()

            ' Only the main explorer starts the background refresher, and only once.
            If IsMainExplorer() AndAlso m_thread Is Nothing Then
                m_thread = New Threading.Thread(AddressOf ThreadRun)
                m_thread.IsBackground = True
                m_thread.Name = "Background Explorer Refresher"
                m_thread.Start()
            End If

        End Sub

        Protected Overrides Sub OnControlEvent(sender As Forms.Control, e As Forms.ControlEventArg)

            If sender.Name = "TGViews" Then
                Select Case e.Name

                    Case "OnShowContextMenu"
                        If IsMainExplorer() Then
                            Dim ev As OblaTec.BW2Browser.Controls.TreeGrid.OnShowContextMenu = DirectCast(e, OblaTec.BW2Browser.Controls.TreeGrid.OnShowContextMenu)
                            Dim tg As OblaTec.BW2Browser.Controls.TreeGrid = DirectCast(sender, OblaTec.BW2Browser.Controls.TreeGrid)

                            tg.RowContextMenu = New MenuBar()

                            ' Grouped rows are modules. They offer hiding the module, showing the
                            ' modules hidden in the ModuleVisiblity setting, and showing the
                            ' hidden views under this module from ViewVisiblity.
                            If ev.IsGroupedRow Then

                                'Hide item
                                tg.RowContextMenu.Add(Menus("HideModule"))
                                ' The menu is shared, so the target id is stored on it each time
                                ' the menu opens.
                                Menus("HideModule").CustomData("ID") = ev.ID

                                Menus("ShowHiddenModules").Clear()
                                Dim t As Table = UserSettings.GetTable("ModuleVisiblity")

                                If Not t Is Nothing Then
                                    t.SortIndexes.Add("View_Order")
                                    t.SortIndexes.Add("View_Caption")
                                    t.SortIndexes.Sort()

                                    With Menus("ShowHiddenModules")
                                        For i As Integer = 0 To t.RowCount - 1
                                            Dim Caption As String = CStr(t.GetValue(i, "View_Caption"))
                                            .Add("ShowHiddenModule:" & CLng(t.GetValue(i, "View_ID")), Caption, CStr(t.GetValue(i, "View_Picturename")), "").CurrentCaption = Caption
                                        Next
                                    End With

                                    If t.RowCount > 0 Then tg.RowContextMenu.Add(Menus("ShowHiddenModules"))
                                End If


                                Menus("ShowHiddenViews").Clear()
                                t = UserSettings.GetTable("ViewVisiblity")

                                If Not t Is Nothing Then
                                    t.Filters.Clear()
                                    t.Filters.Add(t.Columns.Column("View_Parent_View_ID").Index, FilterOperator.Equal, ev.ID)
                                    t.Filters.Filter()

                                    t.SortIndexes.Add("View_Order")
                                    t.SortIndexes.Add("View_Caption")
                                    t.SortIndexes.Sort()

                                    With Menus("ShowHiddenViews")
                                        For i As Integer = 0 To t.RowCount - 1
                                            Dim Caption As String = CStr(t.GetValue(i, "View_Caption"))
                                            .Add("ShowHiddenView:" & CLng(t.GetValue(i, "View_ID")), Caption, CStr(t.GetValue(i, "View_Picturename")), "").CurrentCaption = Caption
                                        Next
                                    End With

                                    If t.RowCount > 0 Then
                                        tg.RowContextMenu.AddSeparator()
                                        tg.RowContextMenu.Add(Menus("ShowHiddenViews"))
                                    End If

                                End If

                            ElseIf CLng(tg.InnerTable.GetValue(ev.RowIndex, "View_BOID")) = Business.Constants.Common.Objects.View.Id Then

                                'Hide item
                                Dim parentId As Long = CLng(tg.InnerTable.GetValue(ev.RowIndex, "View_Parent_View_ID"))

                                ' A view can be hidden only when its parent is a root module with
                                ' more than one child, so a module never loses its last view this
                                ' way.
                                If parentId <> 0 Then

                                    If TableUtilities.GetChildCount(tg.InnerTable, "View_Parent_View_ID", parentId) > 1 Then
                                        Dim parentRow As Integer = tg.InnerTable.GetRowIndex(parentId, "View_ID")

                                        If parentRow >= 0 AndAlso CLng(tg.InnerTable.GetValue(parentRow, "View_Parent_View_ID")) = 0 Then
                                            tg.RowContextMenu.Add(Menus("HideView"))
                                            Menus("HideView").CustomData("ID") = ev.ID
                                        End If
                                    End If

                                End If

                            End If
                        End If

                    Case "MenuItem.DeleteItem"

                        ' Deletion from the main explorer tree is blocked.
                        If IsMainExplorer() Then
                            e.Handled = True
                        Else

                            Dim tg As OblaTec.BW2Browser.Controls.TreeGrid = DirectCast(sender, OblaTec.BW2Browser.Controls.TreeGrid)

                            Dim hasChildren As Boolean
                            hasChildren = CBool(tg.InnerTable.GetValue("BW2HasChildren"))

                            ' Only rows with children are handled here; other deletions keep the
                            ' default handling.
                            If hasChildren Then
                                e.Handled = True

                                Dim toDel As New ArrayList
                                RemoveSecurely(tg, tg.InnerTable.CurrentRowIndex, toDel)

                                Try
                                    ' toDel holds id/BOID pairs, children before their folder;
                                    ' e.g. 6 entries are 3 items, shown as 0/3, 1/3, 2/3. The
                                    ' first failure stops the loop with a message, and the items
                                    ' deleted so far stay deleted.
                                    For i As Integer = 0 To toDel.Count - 1 Step 2
                                        SetProgress(i \ 2 & "/" & toDel.Count \ 2)
                                        SetProgress(i / toDel.Count)
                                        Dim deletetItemID As Long = CLng(toDel(i))
                                        Dim deletetItemBOID As Long = CLng(toDel(i + 1))

                                        Portal.DeleteItem(deletetItemID, deletetItemBOID, Nothing, Nothing)
                                    Next
                                Catch ex As Exception
                                    Me.MsgBox(ex.Message)
                                End Try

                                SetProgress("")
                            End If
                        End If


                    Case "QueryDragStart"
                        Dim ev As OblaTec.BW2Browser.Controls.TreeGrid.QueryDragStart = DirectCast(e, OblaTec.BW2Browser.Controls.TreeGrid.QueryDragStart)

                        ' Only view items can be dragged.
                        If ev.DragSource_BOID <> Business.Constants.Common.Objects.View.Id Then
                            ev.DragAllowed = False
                            ev.Handled = True
                        End If

                    Case "DragEnter"
                        Dim ev As OblaTec.BW2Browser.Controls.TreeGrid.DragEnter = DirectCast(e, OblaTec.BW2Browser.Controls.TreeGrid.DragEnter)

                        If ev.DropTarget_BOID <> Portal.ConfigurationInfo.BusinessObjectInfos("bcf2916f-f503-4b9a-8305-edb57c68322f").ID Then
                            ev.DropEffect = System.Windows.Forms.DragDropEffects.None
                            ev.Handled = True
                        End If

                    Case "DragOver"
                        Dim ev As OblaTec.BW2Browser.Controls.TreeGrid.DragOverEvent = DirectCast(e, OblaTec.BW2Browser.Controls.TreeGrid.DragOverEvent)
                        If ev.DropTarget_BOID = Business.Constants.Common.Objects.Tag.Id OrElse ev.DropTarget_BOID = Business.Constants.Common.Objects.PersonalTag.Id Then
                            ' Copy is offered on tag targets only when the data carries a grid
                            ' selection from this portal instance.
                            If Not CType(e.Argument("PortalGridSelectionObject"), System.Windows.Forms.DataObject) Is Nothing AndAlso CType(e.Argument("PortalGridSelectionObject"), System.Windows.Forms.DataObject).GetDataPresent("CYRIVO." & OblaTec.BW2Browser.Portal.CurrentInstance.GUID & ".GridSelection", False) Then
                                ev.DropEffect = System.Windows.Forms.DragDropEffects.Copy
                            End If
                        End If
                    Case "DragDrop"
                        Dim ev As OblaTec.BW2Browser.Controls.TreeGrid.DragDropEvent = DirectCast(e, OblaTec.BW2Browser.Controls.TreeGrid.DragDropEvent)
                        If ev.DropTarget_BOID = Business.Constants.Common.Objects.Tag.Id OrElse ev.DropTarget_BOID = Business.Constants.Common.Objects.PersonalTag.Id Then
                            HandleTagDragAndDropEvent(sender, e)
                        ElseIf ev.DropTarget_BOID <> Business.Constants.Common.Objects.View.Id Then
                            ev.DropAllowed = False
                            ev.Handled = True
                        End If

                    Case "DragLeave"

                    Case "SelectRow"
                        Try
                            Dim tg As OblaTec.BW2Browser.Controls.TreeGrid = DirectCast(sender, OblaTec.BW2Browser.Controls.TreeGrid)

                            If tg.Active Then

                                Dim open_item_id As Long = 0
                                If tg.InnerTable.Columns.Exists("View_Open_Item_ID") Then open_item_id = CLng(tg.InnerTable.GetValue("View_Open_Item_ID"))

                                ' A missing or unreadable RunTimeCreateSubStructure leaves 0.
                                Dim subStruct As Long = 0
                                Try
                                    subStruct = CLng(tg.InnerTable.GetValue("RunTimeCreateSubStructure"))
                                Catch
                                End Try


                                Dim mh As OblaTec.BW2Browser.Forms.FormHost = ContentHost()
                                If Not mh Is Nothing Then
                                    Dim open_boid As Long = 0
                                    If tg.InnerTable.Columns.Exists("View_Overview_BusinessObject_ID") Then open_boid = CLng(tg.InnerTable.GetValue("View_Overview_BusinessObject_ID"))

                                    ExplorerView.OpenInHost(Me, mh, tg.SelectedItemID, open_boid, open_item_id, subStruct, "", "", CBool(tg.InnerTable.GetValue("View_AllowUserFilter")))
                                    OnAfterViewSelected(mh)
                                End If
                            End If
                        Catch bwe As OblaTec.BW2Global.BW2SecurityException
                            ' Only security exceptions are logged and swallowed; others propagate.
                            Portal.Trace.Log(bwe, Me)
                        End Try
                    Case "RefreshingData"
                        Dim ev As OblaTec.BW2Browser.Controls.TreeGrid.RefreshingData = DirectCast(e, OblaTec.BW2Browser.Controls.TreeGrid.RefreshingData)

                        SyncLock Me
                            ' Before the first build, the grid gets an empty table, and
                            ' NeedsRefresh asks the background thread to build the views.
                            If m_currViews Is Nothing Then
                                NeedsRefresh = True
                                ev.Table = New Tools.Table()
                            Else
                                ev.Table = m_currViews
                            End If

                        End SyncLock

                        e.Handled = True

                End Select
            End If

            If IsMainExplorer() AndAlso e.Name = "ActionRestrictionQuery" AndAlso e.StringArgument("ActionKey") = "CopyItem" Then
                'view is no longer "draggable" but we still want to copy views
                Try
                    e.Argument("Restriction") = OblaTec.BW2Browser.Infos.ActionInfo.ActionRestrictionStyle.None
                    e.Handled = True
                Catch
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Relates each dropped item to the target tag. The tag must be an identifier for the
        ''' dragged items' kind, and existing relations are read in the same batch. The Finally
        ''' hides the progress bar on every path, early returns included.
        ''' </summary>
        Protected Overridable Sub HandleTagDragAndDropEvent(sender As Forms.Control, e As Forms.ControlEventArg)
            Dim tg As OblaTec.BW2Browser.Controls.TreeGrid = DirectCast(sender, OblaTec.BW2Browser.Controls.TreeGrid)

            If TypeOf e Is OblaTec.BW2Browser.Controls.TreeGrid.DragDropEvent Then
                Dim ev As OblaTec.BW2Browser.Controls.TreeGrid.DragDropEvent = DirectCast(e, OblaTec.BW2Browser.Controls.TreeGrid.DragDropEvent)
                Dim tagItemId As Long = ev.DropTarget_ID
                Dim tagItemBoid As Long = ev.DropTarget_BOID

                Try
                    If e.Argument("PortalGridSelectionObject") Is Nothing Then Return

                    Dim isDocumentDrop As Boolean = (Not e.Argument("PortalDocumentDataObject") Is Nothing)

                    Dim gridSelect As DataObject = DirectCast(e.Argument("PortalGridSelectionObject"), DataObject)
                    If Not gridSelect.GetDataPresent("CYRIVO." & BW2Browser.Portal.CurrentInstance.GUID & ".GridSelection", False) Then Return

                    Dim dragDropData As Forms.DragDropData = CType(gridSelect.GetData("CYRIVO." & BW2Browser.Portal.CurrentInstance.GUID & ".GridSelection", False), BW2Browser.Forms.DragDropData)

                    Dim idCondition = BusinessSuiteBase.GetIdentifierSqlWhere(Nothing, dragDropData.SelectionUniqueIds, "")

                    Dim getAdditionalRelations As String = String.Empty

                    Dim getTagSql = "SELECT Dimension_ID FROM terpDimensions WHERE Dimension_ID=" & tagItemId & " AND " & idCondition.Replace("[{IDFIELD}]", "Dimension_ID")

                    ' Documents are linked through terpDocumentsLinks and other items through
                    ' terpItemsAdditionalRelations; the existing-relation check uses the matching
                    ' table.
                    If isDocumentDrop Then
                        getAdditionalRelations = "SELECT DocumentLink_Document_ID FROM terpDocumentsLinks WHERE DocumentLink_Item_ID = " & tagItemId &
                            " AND DocumentLink_Document_ID IN (" & String.Join(", ", dragDropData.SelectionIDs) & ")"
                    Else
                        getAdditionalRelations = "SELECT ItemAdditionalRelation_Item_ID FROM terpItemsAdditionalRelations WHERE ItemAdditionalRelation_Related_Item_ID = " &
                            tagItemId & " AND ItemAdditionalRelation_Item_ID IN (" & String.Join(", ", dragDropData.SelectionIDs) & ")"
                    End If

                    Dim tables() As Table = GetTables({getTagSql, getAdditionalRelations})

                    'If no entry, means that the target tag is not identifier
                    If tables(0).RowCount = 0 Then
                        MsgBox(GetCaptionByKey("IncompatibleTag"), "Prime")
                        Return
                    End If

                    Dim relationColumn As String = If(isDocumentDrop, "DocumentLink_Document_ID", "ItemAdditionalRelation_Item_ID")
                    Dim existingRelations As New List(Of Long)
                    For i = 0 To tables(1).RowCount - 1
                        existingRelations.Add(CLng(tables(1).GetValue(i, relationColumn)))
                    Next

                    For Each itemId In dragDropData.SelectionIDs
                        AddTagRelation(tagItemId, itemId, isDocumentDrop, existingRelations)
                    Next

                Finally
                    BW2Browser.Portal.CurrentInstance.Application.ProgressBarProvider.ProgressBarVisible = False
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Each item is checked on its own. An existing relation or missing Edit permission shows a
        ''' message and skips only that item, so dropping several items can show several messages.
        ''' </summary>
        Private Sub AddTagRelation(tagId As Long, itemId As Long, isDocument As Boolean, ignoreIds As List(Of Long))
            If ignoreIds.Contains(itemId) Then
                MsgBox(GetCaptionByKey("TagAlreadyExists"), "Prime")
                Return
            End If

            Dim boi = Portal.ConfigurationInfo.BusinessObjectInfos.Item(Portal.GetItemBOID(itemId))

            If Not Portal.User.HasPermission(boi.SecurityGroupGUID, Nortavex.ObjectModel.ItemPermission.Edit, boi, itemId, Me) Then
                MsgBox(GetCaptionByKey("NoEditPermissionToAddTag"), "Prime")
                Return
            End If

            If Not isDocument Then
                Dim relation As BusinessItem = Me.CreateItem(Business.Constants.Common.Objects.AdditionalRelation.Guid)
                relation.Properties("ItemAdditionalRelation_Item_ID").Value = itemId
                relation.Properties("ItemAdditionalRelation_Related_Item_ID").Value = tagId
                relation.SaveAndClose()
            Else
                Dim relation As BusinessItem = Me.CreateItem(Business.Constants.DocumentManagement.Objects.DocumentLink.Guid)
                relation.Properties("DocumentLink_Document_ID").Value = itemId
                relation.Properties("DocumentLink_Item_ID").Value = tagId
                relation.SaveAndClose()
            End If
        End Sub

        Protected Overrides Sub OnFillToolBar()

            MyBase.OnFillToolBar()

            If Menus.KeyExists("MainTabs") Then
                Dim ch As MenuItem() = Menus("MainTabs").GetChildren
                For i As Integer = 0 To ch.Length - 1
                    Me.Host.ToolBar.AddAtPosition(ch(i), i, True, 0)
                Next
            End If

            Me.Host.ToolBar.SetMenuProvider(Me.Host.ToolBar.GetMenuProvider)
        End Sub

        Public Property AutoFocusHost As Boolean = True

        Protected Overridable Sub OnAfterViewSelected(host As Forms.FormHost)
            'This function is called after the a view has been selected and the host has been populated

            'get the menu provider if available from the Businessitem
            If Me.Host.ToolBar.SupportsContextDependentItems Then
                Dim menuProvider As Controls.IMenuProvider

                If Not host.BusinessItem Is Nothing Then
                    menuProvider = host.BusinessItem.GetMenuProvider
                End If

                'check if a treegrid has a ribbonmenukey assigned
                If menuProvider Is Nothing Then
                    For Each c As OblaTec.BW2Browser.Forms.Control In host.GetControls
                        If TypeOf c Is OblaTec.BW2Browser.Controls.TreeGrid Then
                            Dim tg As OblaTec.BW2Browser.Controls.TreeGrid = DirectCast(c, OblaTec.BW2Browser.Controls.TreeGrid)
                            If Not String.IsNullOrEmpty(tg.RibbonMenuKeys) Then
                                menuProvider = New Controls.TreeGridMenuProvider(tg)
                                Exit For
                            End If
                        End If
                    Next
                End If

                Me.Host.ToolBar.SetMenuProvider(menuProvider)

            End If


            If AutoFocusHost Then
                host.SetFirstFocus()

            End If
        End Sub

        Public Overridable Sub OnRefreshExplorer()
            DirectCast(Host.Control("TGViews"), OblaTec.BW2Browser.Controls.TreeGrid).InvalidateData()
        End Sub

        Public Overridable Sub OnSetStartupSelection()

        End Sub

        ''' <summary>
        ''' Decides whether a tag change needs a tree rebuild. With no matching row, it refreshes
        ''' only if the tag was shown, because the tag was deleted or no longer qualifies. A row
        ''' that was not shown means the tag was added. Otherwise it refreshes when the parent
        ''' changed or the shown caption ends with none of the ten language captions.
        ''' </summary>
        Private Function IsTagRelevantForRefresh(ItemID As Long, boi As Infos.BusinessObjectInfo, isExists As Boolean, parentId As Long, caption As String) As Boolean
            If Not tagsBoids.Contains(boi.ID) Then Return False

            Dim whereCondActivity As String = BusinessSuiteBase.GetIdentifierSqlWhere(Nothing, Nothing, Business.Constants.Activities.Objects.Email.Guid)
            Dim whereCondDocument As String = BusinessSuiteBase.GetIdentifierSqlWhere(Nothing, Nothing, Business.Constants.DocumentManagement.Objects.Document.Guid)
            ' Matches public tags, or personal tags owned by the current user, that are
            ' identifiers for e-mails or documents.
            Dim sqlCondition = " WHERE (Dimension_BOID=" + Business.Constants.Common.Objects.Tag.Id.ToString() + " OR (Dimension_BOID=" + Business.Constants.Common.Objects.PersonalTag.Id.ToString() + " AND Dimension_Custom1_Item_ID=" & Portal.User.ID & ")) AND ((" +
            whereCondActivity.Replace("[{IDFIELD}]", "Dimension_ID") + ") OR (" + whereCondDocument.Replace("[{IDFIELD}]", "Dimension_ID") + "))"

            Dim sql As String = "
SELECT 
    Dimension_Parent_Dimension_ID, 
    Caption_Caption01, 
    Caption_Caption02, 
    Caption_Caption03, 
    Caption_Caption04, 
    Caption_Caption05, 
    Caption_Caption06, 
    Caption_Caption07, 
    Caption_Caption08, 
    Caption_Caption09, 
    Caption_Caption10
FROM terpDimensions 
JOIN [dbo].[terpCaptions] ON [Caption_ID] = Dimension_ID
" & sqlCondition & " AND Dimension_ID = " & ItemID

            Dim row As ITableRow = DataTableProviderHelper.GetTableRows(Portal.GetTableNoCacheUpdate(sql)).FirstOrDefault()

            If row Is Nothing Then
                Return isExists 'the identifier has been deleted
            ElseIf Not isExists Then
                Return True 'the identifier has been added
            Else
                Dim parentBOId As Long = Convert.ToInt64(row("Dimension_Parent_Dimension_ID"))
                Dim captionsRow() As String = {row("Caption_Caption01").ToString(), row("Caption_Caption02").ToString(),
                row("Caption_Caption03").ToString(), row("Caption_Caption04").ToString(),
                row("Caption_Caption05").ToString(), row("Caption_Caption06").ToString(),
                row("Caption_Caption07").ToString(), row("Caption_Caption08").ToString(),
                row("Caption_Caption09").ToString(), row("Caption_Caption10").ToString()}
                Return (parentBOId <> parentId) OrElse Not captionsRow.Any(Function(i) Not i.IsEmpty() AndAlso caption.EndsWith(i))
            End If
        End Function

        ''' <summary>
        ''' Views, view filters and security-relevant objects always cause a rebuild; tags cause one
        ''' only on a relevant change.
        ''' </summary>
        Protected Overridable Function IsRelevantForRefresh(ItemID As Long, boi As Infos.BusinessObjectInfo, isExists As Boolean, parentId As Long, caption As String) As Boolean
            If relevantForRefreshBOIds.Contains(boi.ID) Then Return True
            If Portal.IsSecurityRelevant(boi) Then Return True
            If IsTagRelevantForRefresh(ItemID, boi, isExists, parentId, caption) Then Return True
            Return False
        End Function

        Protected Overridable Function IsRelevantForDelete(ItemID As Long, boi As Infos.BusinessObjectInfo) As Boolean
            If relevantForRefreshBOIds.Contains(boi.ID) Then Return True
            If Portal.IsSecurityRelevant(boi) Then Return True
            Return False
        End Function

        Protected Overridable Sub OnBeforeRefreshingViewData(t As Table)

            'Move children of MainExplorerPage=True root views to top level, order relative to other root side views
            'Then delete these views

            If IsMainExplorer() AndAlso t.Columns.Exists("View_MainExplorerPage") Then
                Dim rootNodeBase As New Dictionary(Of Long, Decimal)
                For i As Integer = 0 To t.RowCount - 1
                    If CLng(t.GetValue(i, "View_Parent_View_ID")) = 0 Then
                        If CBool(t.GetValue(i, "View_MainExplorerPage")) Then
                            rootNodeBase(CLng(t.GetValue(i, "View_ID"))) = CDec(t.GetValue(i, "View_Order"))
                        End If
                    End If
                Next

                For i As Integer = 0 To t.RowCount - 1
                    Dim pid As Long = CLng(t.GetValue(i, "View_Parent_View_ID"))

                    If rootNodeBase.ContainsKey(pid) Then
                        t.SetValue(i, "View_Parent_View_ID", 0)
                        ' Example: a page view with order 3 and a child with order 20 gives the
                        ' child 3.2, so it sorts after root views ordered 3 and before 4, as long
                        ' as child orders stay below 100.
                        t.SetValue(i, "View_Order", rootNodeBase(pid) + CDec(t.GetValue(i, "View_Order")) / 100)
                    End If
                Next

                ' Page views are deleted only after all their children have been moved;
                ' grandchildren keep their parents.
                For Each o As KeyValuePair(Of Long, Decimal) In rootNodeBase
                    t.DeleteByValue(o.Key, "View_ID")
                Next

            End If


        End Sub

        ''' <summary>
        ''' Collects id/BOID pairs for a folder view and its subfolders, depth first with children
        ''' before their parent, so deletion runs bottom-up. Only folders and one group object type
        ''' are collected; other children are left in place. A child whose stored BOID differs from
        ''' the grid's, or cannot be read, is skipped.
        ''' </summary>
        Public Sub RemoveSecurely(tg As Controls.TreeGrid, rowindex As Integer, toDelete As ArrayList)
            Dim folderBoid As Long = Business.Constants.Common.Objects.View.Id
            Dim groupBoid As Long = Portal.GetItemIDbyGUID("350ff960-5e71-46cf-9303-53de156c44ed")

            Dim boid As Long = CLng(tg.InnerTable.GetValue(rowindex, tg.BOIDColumn))

            If boid = folderBoid Then
                Dim children() As Long = tg.GetChildren(rowindex)
                If Not children Is Nothing Then
                    For Each childId As Long In children
                        Dim i As Integer = tg.InnerTable.GetRowIndex(childId, tg.IDColumn)
                        Dim childBoid As Long = CLng(tg.InnerTable.GetValue(i, tg.BOIDColumn))
                        If childBoid = folderBoid OrElse childBoid = groupBoid Then
                            Try
                                If Portal.GetItemBOID(childId) <> childBoid Then
                                    childBoid = 0
                                End If
                            Catch ex As Exception
                                childBoid = 0
                            End Try

                        End If
                        If childBoid = folderBoid Then
                            RemoveSecurely(tg, i, toDelete)
                            toDelete.Add(childId)
                            toDelete.Add(childBoid)
                        ElseIf childBoid = groupBoid Then
                            toDelete.Add(childId)
                            toDelete.Add(childBoid)
                        End If
                    Next
                End If
            End If
            If boid = folderBoid OrElse boid = groupBoid Then
                Dim ID As Long = CLng(tg.InnerTable.GetValue(rowindex, tg.IDColumn))
                toDelete.Add(ID)
                toDelete.Add(boid)
            End If


        End Sub

        Public Function GetSubTable(FromID As Long) As Table
            Return GetExplorerDataSubstructure(FromID)

        End Function

        Public Sub RefreshData()

        End Sub

        Protected Sub FillViewRow(t As Table, ix As Integer)
            'make sure the caption is there

            Dim cap As String = Portal.Cache.GetItemTextMedium(CLng(t.GetValue(ix, "View_ID")))
            If cap = "" Then cap = Portal.Cache.GetItemTextMedium(CLng(t.GetValue(ix, "View_Overview_BusinessObject_ID")))
            t.SetValue(ix, "View_Caption", cap)


            'display the correct picture
            Dim pic As String = CStr(t.GetValue(ix, "View_Picturename"))

            If pic = "" Then pic = Portal.Cache.GetItemTextPictureName(CLng(t.GetValue(ix, "View_Open_Item_ID")))
            If pic = "" Then pic = Portal.Cache.GetItemTextPictureName(CLng(t.GetValue(ix, "View_Overview_BusinessObject_ID")))

            t.SetValue(ix, "View_Picturename", pic)

        End Sub

        ''' <summary>
        ''' Marks the row 1 and recursively every child by View_Parent_View_ID. The ix &lt;&gt; i
        ''' check guards only a view that is its own parent.
        ''' </summary>
        Private Sub SetHidden(innertable As Table, ix As Integer)


            'set the current item hidden
            innertable.SetValue(ix, "RunTimeHide", 1)

            Dim parentId As Long = CLng(innertable.GetValue(ix, "View_ID"))

            If parentId <> 0 Then
                'loop through the rows
                For i As Integer = 0 To innertable.RowCount - 1

                    If CLng(innertable.GetValue(i, "View_Parent_View_ID")) = parentId Then

                        'compare if fromix is different than i (otherwise endless loop)
                        If ix <> i Then

                            SetHidden(innertable, i)
                        End If

                    End If

                Next

            End If
        End Sub

        ''' <summary>
        ''' Tags the row and recursively its children with val, with the same self-parent guard as
        ''' SetHidden.
        ''' </summary>
        Private Sub SetSubStructure(innertable As Table, ix As Integer, val As Long)

            innertable.SetValue(ix, "RunTimeCreateSubStructure", val)

            Dim parentId As Long = CLng(innertable.GetValue(ix, "View_ID"))

            If parentId <> 0 Then
                'loop through the rows
                For i As Integer = 0 To innertable.RowCount - 1

                    If ix <> i Then
                        If CLng(innertable.GetValue(i, "View_Parent_View_ID")) = parentId Then
                            SetSubStructure(innertable, i, val)
                        End If
                    End If

                Next

            End If
        End Sub

        ''' <summary>
        ''' filters the rows which don't have access rights for
        ''' </summary>
        ''' <param name="innertable"></param>
        ''' <param name="ExplorerViewFilterID"></param>
        ''' <remarks></remarks>
        Friend Sub CheckSecurity(innertable As Table, Optional ExplorerViewFilterID As Long = 0)

            ' RunTimeHide codes used below: 0 is visible, 1 is hidden and deleted at the end, and
            ' 2 is a folder view hidden for now that is shown again when any descendant stays
            ' visible. The hide map collects views that are dropped in the last pass if none of
            ' their direct children stays visible.
            Dim hide As New Hashtable
            Dim i As Integer
            For i = 0 To innertable.RowCount - 1

                Try

                    Dim BussinessItemHide As Boolean = False
                    Dim itemID As Long = CLng(innertable.GetValue(i, "View_ID"))

                    ' Me(itemID) is the default ViewVisibility property, so a view the user hid is
                    ' removed together with its whole subtree.
                    If Not Me(itemID) Then BussinessItemHide = True

                    ' With a module filter set, every root view except the selected one is hidden,
                    ' which removes all other modules.
                    If ExplorerViewFilterID <> 0 AndAlso CLng(innertable.GetValue(i, "View_Parent_View_ID")) = 0 AndAlso CLng(innertable.GetValue(i, "View_ID")) <> ExplorerViewFilterID Then BussinessItemHide = True

                    ' Inactive views are hidden only in the main explorer. Exit Try skips the
                    ' remaining checks for this row and moves on to the next one.
                    If BussinessItemHide OrElse (IsMainExplorer() AndAlso Not CBool(innertable.GetValue(i, "View_Active"))) Then
                        SetHidden(innertable, i)
                        hide(CLng(innertable.GetValue(i, "View_ID"))) = 1
                        Exit Try 'continue while	
                    End If

                    ' A row already marked, for example through a hidden ancestor processed
                    ' earlier, skips the checks.
                    If CInt(innertable.GetValue(i, "RunTimeHide")) = 0 Then

                        'Check independently for security gropu, registry entry, etc...

                        Dim IsHide As Boolean = False
                        Dim sgg As String = CStr(innertable.GetValue(i, "View_SecurityGroup_Guid"))

                        If sgg <> "" Then
                            ' The security group hides the view only when the user has neither
                            ' Read nor System permission on it.
                            If Not Portal.User.HasPermission(sgg, Nortavex.ObjectModel.ItemPermission.Read) AndAlso Not Portal.User.HasPermission(sgg, Nortavex.ObjectModel.ItemPermission.System) Then
                                SetHidden(innertable, i)
                                hide(CLng(innertable.GetValue(i, "View_ID"))) = 1
                                IsHide = True
                            End If
                        End If

                        If Not IsHide Then
                            If innertable.Columns.Exists("View_Disabling_RegistryEntry_Guid") Then
                                Dim reg As String = CStr(innertable.GetValue(i, "View_Disabling_RegistryEntry_Guid"))
                                If reg <> "" Then
                                    If Not Portal.RegistryEntryBoolean(reg, True) Then
                                        SetHidden(innertable, i)
                                        hide(CLng(innertable.GetValue(i, "View_ID"))) = 1
                                        IsHide = True
                                    End If
                                End If
                            End If
                        End If

                        If Not IsHide Then

                            Dim substruct_set As Boolean = False

                            ' A view flagged View_CreateSubStructure tags itself and its whole
                            ' subtree with its own id, unless an ancestor already tagged it.
                            ' UpdateExplorerData and GetExplorerDataSubstructure split the tree by
                            ' that id.
                            If CBool(innertable.GetValue(i, "View_CreateSubStructure")) AndAlso CInt(innertable.GetValue(i, "RunTimeCreateSubStructure")) = 0 Then
                                SetSubStructure(innertable, i, CLng(innertable.GetValue(i, "View_ID")))
                                substruct_set = True
                            End If

                            Dim open_boid As Long = CLng(innertable.GetValue(i, "View_Overview_BusinessObject_ID"))
                            Dim root_view As Boolean = CLng(innertable.GetValue(i, "View_Parent_View_ID")) = 0

                            If open_boid <> 0 Then
                                'fully independent view


                                Dim open_item_id As Long = CLng(innertable.GetValue(i, "View_Open_Item_ID"))

                                If Portal.ConfigurationInfo.BusinessObjectInfos.Exists(open_boid) Then

                                    Dim boi As Infos.BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(open_boid)

                                    ' Objects that are not items need System permission. Item
                                    ' objects need Read permission on the open item.
                                    If boi.Type = Infos.BusinessObjectInfo.ObjectType.Overview Then
                                        If Not Portal.User.HasPermission(boi.SecurityGroupGUID, Nortavex.ObjectModel.ItemPermission.System, boi, 0, Nothing) Then
                                            SetHidden(innertable, i)
                                            hide(CLng(innertable.GetValue(i, "View_ID"))) = 1
                                        End If
                                    ElseIf Not Portal.User.HasPermission(boi.SecurityGroupGUID, Nortavex.ObjectModel.ItemPermission.Read, boi, open_item_id) Then
                                        SetHidden(innertable, i)
                                        hide(CLng(innertable.GetValue(i, "View_ID"))) = 1
                                    End If

                                Else
                                    'to support creation of the views
                                    SetHidden(innertable, i)

                                End If

                            ElseIf Not root_view Then
                                'normal sub views which aren't to be overridden

                                If Not substruct_set Then
                                    'they should work fine without data
                                    innertable.SetValue(i, "RunTimeHide", 2) 'temporarily hide
                                    ' The folder is also listed in hide, so it ends as 1 and is
                                    ' deleted unless a descendant reveals it.
                                    hide(CLng(innertable.GetValue(i, "View_ID"))) = 1
                                End If

                            ElseIf root_view AndAlso Not substruct_set Then
                                'special case: pure "folder" views at top level
                                hide(CLng(innertable.GetValue(i, "View_ID"))) = 1

                            End If
                        End If
                    End If


                Catch ex As Exception
                    ' Any failure while checking a row hides the row and its subtree.
                    SetHidden(innertable, i)
                End Try

            Next

            ' Reveals hidden-for-now ancestors. Each visible row walks up its parents and resets
            ' every 2 to 0 until it reaches a parent that is not 2.
            For i = 0 To innertable.RowCount - 1
                If CInt(innertable.GetValue(i, "RunTimeHide")) = 0 Then
                    Dim pid As Long = CLng(innertable.GetValue(i, "View_Parent_View_ID"))

                    Do While pid <> 0
                        Dim ix As Integer = innertable.GetRowIndex(pid, "View_ID")
                        If ix >= 0 AndAlso CInt(innertable.GetValue(ix, "RunTimeHide")) = 2 Then
                            innertable.SetValue(ix, "RunTimeHide", 0)
                            pid = CLng(innertable.GetValue(ix, "View_Parent_View_ID"))
                        Else
                            Exit Do
                        End If
                    Loop
                End If

            Next

            ' now check if all children of hide are hidden by now. if so, hide the parent as well
            For Each o As DictionaryEntry In hide


                ' Only direct children are checked. A listed view with no child at 0, including
                ' one with no children at all, is hidden with its subtree. This runs after the
                ' reveal pass, so folders with visible descendants are kept.
                i = innertable.GetRowIndex(CLng(o.Key), "View_ID")

                If i >= 0 Then
                    Dim hasVisibleChild As Boolean = False

                    For j As Integer = 0 To innertable.RowCount - 1
                        If CLng(innertable.GetValue(j, "View_Parent_View_ID")) = CLng(o.Key) Then
                            If CInt(innertable.GetValue(j, "RunTimeHide")) = 0 Then
                                hasVisibleChild = True
                                Exit For
                            End If
                        End If
                    Next

                    If Not hasVisibleChild Then
                        SetHidden(innertable, i)
                    End If
                End If

            Next

            ' Walks backwards so that deleting a row does not shift rows that are still to be
            ' checked.
            i = innertable.RowCount - 1

            Do While i >= 0

                If CInt(innertable.GetValue(i, "RunTimeHide")) = 1 Then
                    innertable.DeleteRow(i)
                End If

                i -= 1
            Loop

            Dim FirstGroup As Integer = -1
            For i = 0 To innertable.RowCount - 1
                If CLng(innertable.GetValue(i, "View_Parent_View_ID")) <> 0 AndAlso FirstGroup < 0 Then
                    FirstGroup = i
                    Exit For
                End If
            Next

            ' If the current row is out of range or hidden, selection moves to the first non-root
            ' row, or to -1 when only root rows remain.
            If innertable.CurrentRowIndex >= innertable.RowCount OrElse innertable.CurrentRowIndex < 0 OrElse CInt(innertable.GetValue("RunTimeHide")) = 1 Then
                innertable.CurrentRowIndex = FirstGroup
            End If

        End Sub

        ''' <summary>
        ''' Marks rows whose open object is unknown, or that fail to read, with a caption prefix and
        ''' the msgbox4 picture instead of hiding them.
        ''' </summary>
        Friend Sub CheckIntegrity(innertable As Table)

            If Not innertable.Columns.Exists("RunTimeHide") Then
                innertable.Columns.Add("RunTimeHide", Global.OblaTec.BW2Global.DataTypeEnum.tInteger)
            End If

            If Not innertable.Columns.Exists("RunTimeCreateSubStructure") Then
                innertable.Columns.Add("RunTimeCreateSubStructure", Global.OblaTec.BW2Global.DataTypeEnum.tLong)
            End If

            For i As Integer = 0 To innertable.RowCount - 1

                Try
                    Dim sgg As String = CStr(innertable.GetValue(i, "View_SecurityGroup_Guid"))
                    Dim open_boid As Long = CLng(innertable.GetValue(i, "View_Overview_BusinessObject_ID"))
                    Dim root_view As Boolean = CLng(innertable.GetValue(i, "View_Parent_View_ID")) = 0

                    If open_boid <> 0 Then
                        Dim open_item_id As Long = CLng(innertable.GetValue(i, "View_Open_Item_ID"))

                        If Not Portal.ConfigurationInfo.BusinessObjectInfos.Exists(open_boid) Then
                            innertable.SetValue(i, "View_Caption", "Unknown BO: " & CStr(innertable.GetValue(i, "View_Caption")))
                            innertable.SetValue(i, "View_Picturename", "msgbox4")
                        End If

                    End If
                Catch ex As Exception
                    innertable.SetValue(i, "View_Caption", "Error: " & ex.Message & " in " & CStr(innertable.GetValue(i, "View_Caption")))
                    innertable.SetValue(i, "View_Picturename", "msgbox4")
                End Try

            Next
        End Sub

#Region "EMailIntegration"

        Public Overridable Function IsEmailIntegrationActive() As Boolean
            Return True
        End Function

        Private Sub DisposeEMailFileWatcher()
            If Not m_EMailFileWatcher Is Nothing Then
                m_EMailFileWatcher.EnableRaisingEvents = False
                RemoveHandler m_EMailFileWatcher.Changed, AddressOf m_EMailFileWatcher_OnChanged
                m_EMailFileWatcher.Dispose()
                m_EMailFileWatcher = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Runs on the watcher's thread; the work is marshalled to the application through
        ''' InvokeProcessPickupFile. Files already gone are skipped.
        ''' </summary>
        Private Sub m_EMailFileWatcher_OnChanged(From As Object, e As FileSystemEventArgs)
            If File.Exists(e.FullPath) Then
                If e.Name.EndsWith(".mailto", StringComparison.InvariantCultureIgnoreCase) Then
                    InvokeProcessPickupFile(e.FullPath, AddressOf ProcessEMailFile)
                ElseIf e.Name.EndsWith(".primeref", StringComparison.InvariantCultureIgnoreCase) Then
                    InvokeProcessPickupFile(e.FullPath, AddressOf ProcessPrimeRefFile)
                ElseIf e.Name.EndsWith(".ical", StringComparison.InvariantCultureIgnoreCase) Then
                    InvokeProcessPickupFile(e.FullPath, AddressOf ProcessAppointmentFile)
                End If
            End If
        End Sub

        Private Sub InvokeProcessPickupFile(path As String, d As ProcessPickupFileDelegate)
            Dim args As Object() = {path}
            Portal.Application.Invoke(d, args)
        End Sub

        ''' <summary>
        ''' Creates an e-mail activity from a pickup file. The activity is saved before attachments
        ''' are added so it has an ID to attach them to. All attachments are written in one
        ''' transaction, and missing attachment files are skipped. The pickup file is deleted only
        ''' after success; on failure it is logged and left in place.
        ''' </summary>
        Private Sub ProcessEMailFile(path As String)
            Try
                Dim mailInfo As Tools.EMailIntegration.EMail = Tools.EMailIntegration.GetEMail(path)

                Dim EmailActivity = Me.Portal.CreateEmail(mailInfo.ToEmailAddress, Nothing)
                If Not String.IsNullOrEmpty(mailInfo.CCEmailAddress) Then EmailActivity.Properties("Runtime_Cc").ManagedValue = mailInfo.CCEmailAddress
                If Not String.IsNullOrEmpty(mailInfo.BCCEmailAddress) Then EmailActivity.Properties("Runtime_Bcc").ManagedValue = mailInfo.BCCEmailAddress
                EmailActivity.Properties("Activity_Subject").ManagedValue = mailInfo.Subject
                If mailInfo.Body <> "" Then
                    EmailActivity.Properties("Activity_Remarks").ManagedValue = Tools.EMailIntegration.InsertIntoEmailText(CStr(EmailActivity.Properties("Activity_Remarks").Value), vbCrLf & mailInfo.Body)
                End If

                EmailActivity.Save()
                DirectCast(EmailActivity, Activities.EmailBase).Recipients.ClearAll()
                EmailActivity.Show()

                Dim indx As OblaTec.BW2Browser.Forms.Page

                Using script = Me.Portal.CreateDBScript()

                    script.AddBeginTransaction()
                    script.AddCommitAllTransactionsOnExecute()

                    Dim documentService As IDocumentService = ContainerFactory.GetItem(Of IDocumentService)()

                    For Each attachmentFile In mailInfo.Files
                        Dim f = New FileInfo(attachmentFile)
                        If f.Exists Then
                            documentService.CreateAttachment(script, EmailActivity.ID, attachmentFile, 0)
                        End If

                    Next
                    script.Execute()
                End Using

                indx = EmailActivity.Host.Control("TGDocuments").Page

                indx.Container.SetActivePage(indx.Key)
                indx.Container.Expanded = True

                'Delete raw email temp file
                DeleteMailToFileWithAttachments(New FileInfo(path), ".mailto")

            Catch ex As Exception
                Portal.Trace.Log(ex, Me)
            End Try

        End Sub

        ''' <summary>
        ''' Acts only on files whose extension equals extension exactly, case included. The
        ''' attachment folder is the file name without its extension in the same directory; e.g.
        ''' "a1.mailto" goes with folder "a1". Both must lie inside the pickup directory by a
        ''' case-insensitive prefix check, or an InvalidOperationException is thrown before anything
        ''' is deleted.
        ''' </summary>
        Private Sub DeleteMailToFileWithAttachments(mailtoFile As FileInfo, extension As String)
            If String.Compare(mailtoFile.Extension, extension) = 0 Then
                'Delete raw email temp file and attachment folder
                Dim pickupDir = EMailIntegration.GetEnsuredMailFileDirectory()
                Dim tagertPath = Path.Combine(mailtoFile.DirectoryName, Path.GetFileNameWithoutExtension(mailtoFile.Name))
                'Ensure deletion of files in pickup directory only.
                If Not mailtoFile.FullName.StartsWith(pickupDir, StringComparison.InvariantCultureIgnoreCase) Then
                    Throw New InvalidOperationException($"Temporary email files and attachments should be located in the pickup directory! Deletion of mailto file {mailtoFile.FullName} interrupted!")
                End If
                'Set file attributes to read write
                If (mailtoFile.Attributes And FileAttributes.ReadOnly) <> 0 Then
                    ' FileInfo.Delete fails on a read-only file, so the flag is cleared first.
                    mailtoFile.Attributes = mailtoFile.Attributes And (Not FileAttributes.ReadOnly)
                End If
                'Delete folder
                If IO.Directory.Exists(tagertPath) Then
                    'Ensure deletion of files in pickup directory only.
                    If Not tagertPath.StartsWith(pickupDir, StringComparison.InvariantCultureIgnoreCase) Then
                        Throw New InvalidOperationException($"Temporary email files and attachments should be located in the pickup directory! Deletion of attachment folder {tagertPath} interrupted!")
                    End If
                    Directory.Delete(tagertPath, True)
                End If
                mailtoFile.Delete()
            End If
        End Sub

        ''' <summary>
        ''' Opens the item named by the first line of the pickup file and runs its default action; a
        ''' hidden item is closed again. The file is deleted even when it is empty, but not when
        ''' processing fails.
        ''' </summary>
        Private Sub ProcessPrimeRefFile(Path As String)

            Try
                Dim ia() As String = Tools.EMailIntegration.ReadPickupFile(Path)

                If ia.Length > 0 Then
                    Dim bil As Tools.BusinessItemLink = Tools.BusinessItemLink.Parse(ia(0))

                    Dim item As BusinessItem = OpenItem(bil.Id)
                    item.InvokeDefaultAction()
                    If Not item.Visible Then item.Close()
                End If

                File.Delete(Path)
            Catch ex As Exception
                Portal.Trace.Log(ex, Me)
            End Try

        End Sub
#End Region

        Public Sub PreviewActivity(ItemID As Long, boi As Infos.BusinessObjectInfo, Optional text As String = "")
            If m_StartingUp Then Return 'don't try things before GUI is completely set up

            Try
                ' NoHourglassInc is paired with NoHourglassDec in the Finally.
                m_App.NoHourglassInc()

                Dim t As Table = GetTable("SELECT * FROM terpActivities WHERE Activity_ID=" & ItemID & " AND Activity_RecycleBin=0")

                ' Reminder popups pass their own text; otherwise the text is taken from the HTML
                ' remarks.
                If text = "" Then
                    text = TextConverter.ExtractTextFromHTMLBody(CStr(t.GetValue(0, "Activity_Remarks")))
                End If

                Dim info As String = ""
                ' Sender addresses are joined by ";". Without a sender, the activity's general
                ' info is used.
                info = String.Join(";", EMailIntegration.SplitEmailAddresses(t.GetValueAsString(0, "Activity_From")))
                If info = "" Then info = Activities.ActivityBase.GetInfo(Portal, t, 0)

                Dim rbf As OblaTec.BW2Browser.Forms.PopupBannerForm = Forms.PopupBannerForm.ShowPopup(ItemID, boi, info, CStr(t.GetValue(0, "Activity_Subject")), text, CDate(t.GetValue(0, "Activity_DateStart")), "")

                Dim iconItemId As Long = CLng(t.GetValue(0, "Activity_Status_Dimension_ID"))
                ' For a Long, comparing with Nothing tests for 0, so an unset dimension adds no
                ' icon.
                If iconItemId <> Nothing Then
                    Dim picName As String = Portal.Cache.GetItemTextPictureName(iconItemId)

                    If picName <> "" Then rbf.AddIcon(GetIcon(picName))
                End If

                iconItemId = CLng(t.GetValue(0, "Activity_Flag_Dimension_ID"))
                If iconItemId <> Nothing Then
                    Dim picName As String = Portal.Cache.GetItemTextPictureName(iconItemId)

                    If picName <> "" Then rbf.AddIcon(GetIcon(picName))
                End If

                iconItemId = CLng(t.GetValue(0, "Activity_Priority_Dimension_ID"))
                If iconItemId <> Nothing Then
                    If iconItemId <> Portal.GetItemIDbyGUID("0bc599b5-1c28-4ede-a7ff-ec65482017b0") Then 'Not normal priority
                        Dim picName As String = Portal.Cache.GetItemTextPictureName(iconItemId)

                        If picName <> "" Then rbf.AddIcon(GetIcon(picName))
                    End If
                End If

            Finally
                m_App.NoHourglassDec()
            End Try

        End Sub

        ''' <summary>
        ''' Always True; fromID is not consulted.
        ''' </summary>
        Public ReadOnly Property HasSubscribers(fromID As Long) As Boolean
            Get
                Return True
            End Get
        End Property

        Dim m_Subscriptions As New Hashtable
        Dim m_SubscriptionRecount As New Hashtable
        Dim m_SubscriptionRefresh As New Hashtable

        ''' <summary>
        ''' On the first subscriber for an id, a pending refresh mark for that id turns into a full
        ''' refresh and is cleared.
        ''' </summary>
        Public Sub Subscribe(fromID As Long)
            If CInt(m_Subscriptions(fromID)) = 0 Then
                If CBool(m_SubscriptionRefresh(fromID)) Then
                    NeedsRefresh = True
                End If
                m_SubscriptionRefresh.Remove(fromID)
            End If

            m_Subscriptions(fromID) = CInt(m_Subscriptions(fromID)) + 1

        End Sub

        Public Sub Unsubscribe(fromID As Long)
            m_Subscriptions(fromID) = CInt(m_Subscriptions(fromID)) - 1
        End Sub

        Protected m_ExplorerViewFilterID As Long = 0


        Public Sub SetExplorerViewFilter(selID As Long)
            SelectedExplorerModuleID = selID

        End Sub
        Function GetExplorerViewFilterID() As Long
            Return m_ExplorerViewFilterID
        End Function

#Region "Mailnotification"

        Private WithEvents m_NotifyIcon As New NotifyIcon
        Dim m_text As String = "Unread Messages"
        Dim m_EmailBOGUID As String = "25f94278-a862-405c-81ef-c1c8c59659b6"
        Dim m_CalendarMailBOGUID As String = "3b9977a1-ed1c-439a-a8f0-8fbb303f70c8"

        Dim m_UnreadList As New Hashtable
        Dim m_LastID As New ArrayList
        Dim m_MenuHT As New Hashtable

        Private WithEvents m_EMailFileWatcher As FileSystemWatcher

        Dim m_PlayMailSound As Boolean = False

#Region "Initialisation"
        Private Sub InitMailNotification()
            m_NotifyIcon.Icon = GetIcon("email_unread")
            RefreshUnreads()
        End Sub

        ''' <summary>
        ''' The menu layout is fixed by index: 0 is Inbox, 1 removes the icon, 2 is a separator when
        ''' mails are listed, and 3 and up are the mails, newest first. m_MenuHT maps those indexes
        ''' to activity ids; NotifyOpenClick and the double-click depend on this order.
        ''' </summary>
        Private Sub MailNotificationFillContextMenu()
            Try
                m_NotifyIcon.ContextMenu = New System.Windows.Forms.ContextMenu

                m_NotifyIcon.ContextMenu.MenuItems.Add(GetCaptionByKey("Inbox"), AddressOf NotifyOpenClick)
                m_NotifyIcon.ContextMenu.MenuItems.Add(GetCaptionByKey("RemoveIcon"), AddressOf NotifyOpenClick)

                'Add the last items to the list with a separator
                Dim t As Table = GetTable("SELECT Activity_ID,Activity_Subject,Activity_From," &
                    "Activity_DateStart FROM terpActivities WHERE Activity_ID IN (" &
                    Join(m_LastID.ToArray, ",") & ") AND Activity_RecycleBin=0" &
                    " ORDER BY Activity_DateStart DESC")

                m_MenuHT.Clear()

                If t.RowCount > 0 Then
                    m_NotifyIcon.ContextMenu.MenuItems.Add("-").Enabled = False
                End If

                For i As Integer = 0 To t.RowCount - 1
                    Dim j As Integer = i
                    ' Item text is "From: Subject, date", with the date in the pattern ddd
                    ' dd.MM.yyyy HH:mm.
                    Dim menu As New System.Windows.Forms.MenuItem(CStr(t.GetValue(j, 2)) & ": " & CStr(t.GetValue(j, 1)) _
                                & ", " & Format(t.GetValue(j, 3), "ddd dd.MM.yyyy HH:mm"), AddressOf NotifyOpenClick)
                    m_NotifyIcon.ContextMenu.MenuItems.Add(menu)
                    m_MenuHT(menu.Index) = CLng(t.GetValue(j, 0))
                Next

            Catch ex As Exception
                Portal.Trace.Log(ex, Me)
            End Try

        End Sub
#End Region

#Region "Closing, mardownClick"
        Private Sub DisposeMailNotification()
            Try
                m_NotifyIcon.Visible = False
            Catch ex As Exception
            End Try
        End Sub

        Private Sub m_NotifyIcon_DoubleClick(sender As Object, e As EventArgs) Handles m_NotifyIcon.DoubleClick
            Try

                MailNotificationFillContextMenu()

                If m_MenuHT.Count > 0 Then
                    ' Index 3 is the newest listed mail.
                    OpenMailItem(CLng(m_MenuHT(3)))
                Else
                    ShowInbox()
                End If

            Catch ex As Exception
            End Try

        End Sub

        Private Sub m_NotifyIcon_MouseDown(sender As Object, e As MouseEventArgs) Handles m_NotifyIcon.MouseDown
            Try
                If e.Button = MouseButtons.Right Then
                    MailNotificationFillContextMenu()
                End If
            Catch ex As Exception
            End Try
        End Sub

        Private Sub NotifyOpenClick(sender As Object, e As EventArgs)
            Dim itm As System.Windows.Forms.MenuItem = DirectCast(sender, System.Windows.Forms.MenuItem)

            If itm.Index >= 3 Then
                OpenMailItem(CLng(m_MenuHT(itm.Index)))
            ElseIf itm.Index = 1 Then
                ' Removing the icon forgets all unread mails, which hides the tray icon.
                m_LastID.Clear()
                m_MenuHT.Clear()
                m_UnreadList.Clear()
                RefreshUnreads()
            ElseIf itm.Index = 0 Then
                ShowInbox()
            End If

        End Sub

        Private Sub OpenMailItem(ItemID As Long)
            Try
                If ItemID = 0 Then Return 'Avoid time delay

                OpenItem(ItemID).Show()
            Catch ex As Exception
            End Try

        End Sub
#End Region

#Region "Mailhandling"

        Private Sub m_Portal_ItemReadChanged(ID As Long) Handles m_Portal.ItemReadChanged
            If m_Portal.IsItemRead(ID) Then
                If m_UnreadList.ContainsKey(ID) Then
                    m_UnreadList.Remove(ID)
                    m_LastID.Remove(ID)
                    RefreshUnreads() 'This should also be reflected in the trayiter
                End If
            End If
        End Sub

        ''' <summary>
        ''' The icon shows only while unread mails are tracked. The sound plays only when the icon
        ''' is visible and a new mail set the flag, and the flag is reset on every call. Clearing
        ''' ContextMenu makes the next right-click or double-click rebuild it from current data.
        ''' </summary>
        Sub RefreshUnreads()
            Dim visible As Boolean = m_NotifyIcon.Visible

            m_NotifyIcon.Visible = m_UnreadList.Count > 0
            m_text = GetCaptionByKey("UnreadMessages")
            ' NotifyIcon.Text accepts at most 63 characters on .NET Framework, so the caption plus
            ' the count must stay short.
            m_NotifyIcon.Text = m_text & " (" & CStr(m_UnreadList.Count) & ")"

            If m_NotifyIcon.Visible AndAlso m_PlayMailSound Then
                Try
                    Application.PlaySoundFile(Portal.PortalPath + "Notify.wav")
                Catch ex As Exception
                End Try
            End If

            m_PlayMailSound = False

            m_NotifyIcon.ContextMenu = Nothing
        End Sub

        <BW2Browser.BusinessObjects.CallableAction(CallableActionMode.None)>
        Public Sub ShowInbox()
            Try
                Dim tbd As OblaTec.BW2Browser.Controls.TreeGrid = CType(Me.Host.Control("TGViews"), OblaTec.BW2Browser.Controls.TreeGrid)
                ' The inbox is found by its picture name. If no row has it, the lookup throws, the
                ' exception is swallowed and the selection stays unchanged.
                Dim intViewID As Integer = tbd.InnerTable.GetRowIndex("folder_inbox", "View_Picturename")
                tbd.SelectedItemID = CLng(tbd.InnerTable.GetValue(intViewID, "View_ID"))
                Me.Host.GetForm().Activate()
            Catch
            End Try
        End Sub


#End Region
#End Region

#Region "Reminder Handling"

        'Reminder Handling Item- and State Variables
        Private m_ReminderTable As Tools.Table
        Private m_ActiveReminders As New List(Of Long)
        Private m_ReminderDisplayItem As Reminder
        Private WithEvents m_AsyncReminderLoader As New AsyncGetTableConsumer

        Private WithEvents m_ReminderTimer As System.Windows.Forms.Timer
        Private Sub DisposeReminderHandling()
            If Not m_ReminderDisplayItem Is Nothing Then
                m_ReminderDisplayItem.Close()
                m_ReminderDisplayItem = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Copies the delivered table through its bytes and adds the runtime columns that
        ''' UpdateReminderTableDynamicColumns fills. The reference is swapped in one assignment.
        ''' </summary>
        Private Sub m_AsyncThumbnailLoader_AsyncDataAvailable(AsyncGetTableProvider As AsyncGetTableProvider, AsyncGetTableConsumer As AsyncGetTableConsumer, customObject As Object, table As Tools.Table) Handles m_AsyncReminderLoader.AsyncDataAvailable
            Dim Reminderdatatable As New Tools.Table
            Reminderdatatable.SetBytes(table.GetBytes)
            Reminderdatatable.Columns.Add("Runtime_Overdue", OblaTec.BW2Global.DataTypeEnum.tString)
            Reminderdatatable.Columns.Add("Runtime_IsOverdue", OblaTec.BW2Global.DataTypeEnum.tBoolean)
            Reminderdatatable.Columns.Add("Runtime_IsReminderOverdue", OblaTec.BW2Global.DataTypeEnum.tBoolean)
            Reminderdatatable.Columns.Add("Runtime_HistoryBarTopic", OblaTec.BW2Global.DataTypeEnum.tString)

            m_ReminderTable = Reminderdatatable
        End Sub

        Private Sub m_AsyncThumbnailLoader_AsyncDataRequestFailed(AsyncGetTableProvider As AsyncGetTableProvider, AsyncGetTableConsumer As AsyncGetTableConsumer, customObject As Object, ex As Exception, ByRef retry As Boolean) Handles m_AsyncReminderLoader.AsyncDataRequestFailed
            ' A failed load is retried.
            retry = True
        End Sub

        ''' <summary>
        ''' Loads up to 100 reminders of the current user, ordered by reminder date. The request is
        ''' asynchronous: the flag is cleared at once, and the result arrives through
        ''' AsyncDataAvailable.
        ''' </summary>
        Private Sub GetReminderTable()

            Dim ReminderSql = "SELECT TOP 100 Activity_ID, Activity_BOID,Activity_DateReminder,Activity_DateStart,Activity_DateEnd
 ,Activity_Subject, Activity_Account_ID, Activity_AccountContact_ID, Activity_Status_Dimension_ID, Activity_Project_ID
 FROM terpActivities WHERE Activity_AssignedTo_Personnel_ID=" & Portal.User.ID & " AND Activity_RecycleBin=0 AND Activity_DateReminder IS NOT NULL
 AND Activity_BOID IN (" & Portal.ConfigurationInfo.BusinessObjectGroupInfos("8544b007-0421-49f9-9944-8270b27ec42e").MembersID & ")
 ORDER BY Activity_DateReminder, Activity_DateStart, Activity_Subject"
            Portal.AsyncGetTableProvider.GetTable(m_AsyncReminderLoader, ReminderSql, Nothing)
            m_ReminderNeedsRefresh = False
        End Sub

        Private m_reminderLastUpdateTick As DateTime = DateTime.MinValue
        Private Sub UpdateReminderTableDynamicColumns(reminderDisplayTable As Tools.Table)
            If Not reminderDisplayTable Is Nothing Then
                Dim thisUpdateTick As DateTime = DateTime.Now

                For i As Integer = 0 To reminderDisplayTable.RowCount - 1
                    ' Only rows whose reminder time has passed get runtime values.
                    If CDate(reminderDisplayTable.GetValue(i, "Activity_DateReminder")) < thisUpdateTick Then
                        reminderDisplayTable.SetValue(i, "Runtime_IsReminderOverdue", True)
                        Dim startTime As Date = CDate(reminderDisplayTable.GetValue(i, "Activity_DateStart"))
                        ' Distance to the start in either direction, cut to whole minutes: 1 h 5
                        ' min 42.3 s becomes 1 h 5 min.
                        Dim elapsed As TimeSpan = thisUpdateTick.Subtract(startTime).Duration()

                        'Remove ms and sec from timedifferences.
                        elapsed = elapsed.Subtract(TimeSpan.FromMilliseconds(elapsed.Milliseconds))
                        elapsed = elapsed.Subtract(TimeSpan.FromSeconds(elapsed.Seconds))
                        Dim timeSpanCaption As String = String.Empty
                        Try
                            timeSpanCaption = Common.DateTimeFunctions.FormatTimeSpan(Me, elapsed)
                        Catch
                            timeSpanCaption = String.Empty
                        End Try

                        ' "Overdue" is added only when the start has passed; otherwise the span is
                        ' the time left until the start.
                        If startTime < thisUpdateTick Then
                            timeSpanCaption += " " & GetCaptionByKey("Overdue")
                            reminderDisplayTable.SetValue(i, "Runtime_IsOverdue", True)
                        End If


                        reminderDisplayTable.SetValue(i, "Runtime_Overdue", timeSpanCaption)

                        Dim secondaryCaption As String = CStr(reminderDisplayTable.GetValue(i, "Activity_Subject"))
                        Dim linkedItemId As Long = 0

                        linkedItemId = CLng(reminderDisplayTable.GetValue(i, "Activity_Account_ID"))
                        If linkedItemId <> Nothing Then
                            If Portal.Cache.IsCached(linkedItemId) Then
                                secondaryCaption += ", " & Portal.Cache.GetItemTextMedium(linkedItemId)
                            End If
                        End If

                        linkedItemId = CLng(reminderDisplayTable.GetValue(i, "Activity_AccountContact_ID"))
                        If linkedItemId <> Nothing Then
                            If Portal.Cache.IsCached(linkedItemId) Then
                                secondaryCaption += ", " & Portal.Cache.GetItemTextMedium(linkedItemId)
                            End If
                        End If

                        If reminderDisplayTable.Columns.Exists("Activity_PersonnelContact_ID") Then
                            linkedItemId = CLng(reminderDisplayTable.GetValue(i, "Activity_PersonnelContact_ID"))
                            If linkedItemId <> Nothing Then
                                If Portal.Cache.IsCached(linkedItemId) Then
                                    secondaryCaption += ", " & Portal.Cache.GetItemTextMedium(linkedItemId)
                                End If
                            End If
                        End If

                        linkedItemId = CLng(reminderDisplayTable.GetValue(i, "Activity_Project_ID"))
                        If linkedItemId <> Nothing Then
                            If Portal.Cache.IsCached(linkedItemId) Then
                                secondaryCaption += ", " & Portal.Cache.GetItemTextMedium(linkedItemId)
                            End If
                        End If

                        ' Strips the separator left over when the subject is empty.
                        If secondaryCaption.StartsWith(", ") Then
                            secondaryCaption = secondaryCaption.Substring(2)
                        End If

                        secondaryCaption += " (" & timeSpanCaption & ")"

                        reminderDisplayTable.SetValue(i, "Runtime_HistoryBarTopic", secondaryCaption)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Syncs history bar entries with the overdue reminders. New entries raise a popup and a
        ''' sound when showPopUps is set, and entries that are no longer overdue are removed. Always
        ''' shows the reminder dialog, OnlyNew shows it only when a new reminder appeared, and Never
        ''' does not show it.
        ''' </summary>
        Private Sub UpdateReminderDisplay(Optional showReminderWindow As ShowReminderDialog = ShowReminderDialog.OnlyNew, Optional showPopUps As Boolean = True)

            If Not m_ReminderTable Is Nothing Then
                UpdateReminderTableDynamicColumns(m_ReminderTable)

                Dim hasNewReminders As Boolean = False

                Dim newActiveReminders As New List(Of Long)
                For i As Integer = 0 To m_ReminderTable.RowCount - 1
                    Dim itemId As Long = CLng(m_ReminderTable.GetValue(i, "Activity_ID"))
                    Dim boi As Long = CLng(m_ReminderTable.GetValue(i, "Activity_BOID"))

                    If CBool(m_ReminderTable.GetValue(i, "Runtime_IsReminderOverdue")) Then
                        Dim historyBarCaption As String = CStr(m_ReminderTable.GetValue(i, "Runtime_HistoryBarTopic"))
                        Dim mouseOverText As String = CStr(m_ReminderTable.GetValue(i, "Runtime_Overdue"))
                        ' The history id ties each bar entry to its activity, so repeated calls
                        ' update the entry instead of adding another.
                        Dim historyId As String = "Reminder_" & itemId

                        If Host.HasHistoryEntry(historyId) Then
                            Host.SetHistoryEntryToolTipText(historyId, mouseOverText)
                            Host.SetHistoryEntryCurrentText(historyId, historyBarCaption)
                        Else
                            hasNewReminders = True

                            Host.AddHistoryEntry(historyId, historyBarCaption, Portal.Cache.GetItemTextPictureName(boi), itemId, mouseOverText, False, 0, itemId)

                            If showPopUps Then
                                PreviewActivity(itemId, Portal.ConfigurationInfo.BusinessObjectInfos(boi), mouseOverText)

                                Try
                                    Application.PlaySoundFile(Portal.PortalPath + "Alert.wav")
                                Catch
                                End Try
                            End If
                        End If

                        newActiveReminders.Add(itemId)
                    End If
                Next

                For Each reminderId As Long In m_ActiveReminders
                    Dim historyId As String = "Reminder_" & reminderId
                    If Not newActiveReminders.Contains(reminderId) AndAlso Host.HasHistoryEntry(historyId) Then
                        Host.RemoveHistoryEntry(historyId)
                    End If
                Next

                m_ActiveReminders = newActiveReminders

                If showReminderWindow = ShowReminderDialog.Always OrElse (hasNewReminders AndAlso showReminderWindow = ShowReminderDialog.OnlyNew) Then
                    If m_ReminderDisplayItem Is Nothing OrElse m_ReminderDisplayItem.IsClosed Then
                        m_ReminderDisplayItem = DirectCast(CreateItem("9dc8eb37-5aa9-494f-ac9b-da81208c1b0c", False), Reminder) 'Reminder Display
                    End If


                    If Not m_ReminderDisplayItem.Visible Then
                        m_ReminderDisplayItem.Show()
                    End If
                    m_ReminderDisplayItem.Host.GetForm.Activate()
                End If

                ' The dialog gets the current table whenever it exists, shown or not.
                If Not m_ReminderDisplayItem Is Nothing AndAlso Not m_ReminderDisplayItem.Host Is Nothing Then
                    m_ReminderDisplayItem.SetRiminderTable(m_ReminderTable)
                End If
            End If
        End Sub

        <OblaTec.BW2Browser.BusinessObjects.CallableAction(CallableActionMode.None)>
        Public Sub ShowReminder()
            UpdateReminderDisplay(ShowReminderDialog.Always)
        End Sub

        ''' <summary>
        ''' Only flags a reload; the timer fetches the data on its next tick.
        ''' </summary>
        Private Sub m_App_ItemChanged_Reminder(ItemID As Long, boi As Infos.BusinessObjectInfo) Handles m_App.ItemUpdated, m_App.ItemCreated
            If Not m_ReminderNeedsRefresh Then
                If ObjectsSupportRemindersBoid.Contains(boi.ID) Then
                    m_ReminderNeedsRefresh = True
                End If
            End If
        End Sub

        Private Sub m_App_ItemDelete_Reminder(ItemID As Long, boi As Infos.BusinessObjectInfo) Handles m_App.ItemDelete
            If Not m_ReminderTable Is Nothing Then
                If m_ReminderTable.GetRowIndex(ItemID, "Activity_ID") >= 0 Then
                    ' Deleted reminders are removed locally without a reload.
                    m_ReminderTable.DeleteByValue(ItemID, "Activity_ID")
                    UpdateReminderDisplay()
                End If
            End If
        End Sub

        Private Sub m_ReminderTimer_Tick(sender As Object, e As EventArgs) Handles m_ReminderTimer.Tick
            ' The timer is disabled while working so ticks cannot overlap; the Finally restarts it
            ' unless OnDispose has cleared it.
            m_ReminderTimer.Enabled = False
            Try
                If m_ReminderNeedsRefresh Then
                    GetReminderTable()
                Else
                    Dim thisUpdateTick As DateTime = DateTime.Now

                    ' The display updates at most once a second. The first update runs without
                    ' popups, so reminders already overdue at startup only get history entries.
                    If m_reminderLastUpdateTick = DateTime.MinValue OrElse thisUpdateTick.Subtract(m_reminderLastUpdateTick).TotalSeconds >= 1 Then
                        Try
                            If m_reminderLastUpdateTick = DateTime.MinValue Then
                                UpdateReminderDisplay(showPopUps:=False)
                            Else
                                UpdateReminderDisplay()
                            End If

                            m_reminderLastUpdateTick = thisUpdateTick
                        Catch
                        End Try
                    End If
                End If
            Catch ex As Exception
                Portal.Trace.Log(ex, "Failed to process reminder timer event", Me)
            Finally
                If Not m_ReminderTimer Is Nothing Then
                    Try
                        m_ReminderTimer.Enabled = True
                    Catch
                    End Try
                End If
            End Try
        End Sub

        Private Enum ShowReminderDialog
            Never = 0
            OnlyNew = 1
            Always = 2
        End Enum
#End Region

#Region "Footer"

        Private Sub ShowRecycleBinOnMenuItemClick(sender As Tools.MenuItem, b As MouseButtons)
            Try
                CreateItem("beb441dd-a81b-4865-9579-d11fd64f5864").Show()
            Catch ex As Exception
                Portal.Trace.Log(ex, Me)
            End Try
        End Sub

        Private Sub FillStatusBar()

            ' The menu item and its click handler are created only once; later layouts reuse them.
            If Me.Menus.KeyExists("ShowRecycleBin") Then
                Dim m As MenuItem = Me.Menus("ShowRecycleBin")
            Else
                Dim m As MenuItem = Me.Menus.Add("ShowRecycleBin", "RecycleBin", "recyclebin_empty", "TTTRecycleBin")
                AddHandler m.OnClick, AddressOf ShowRecycleBinOnMenuItemClick
            End If

            Me.Host.StatusBar.DrawCaptions = Controls.ToolBar.DrawCaptionStyle.Particular
            Me.Host.StatusBar.Add(Me.Menus("ShowRecycleBin"))
            Me.Host.StatusBar.AddSeparator()

        End Sub
#End Region

#Region "Maintain Actions"

        <OblaTec.BW2Browser.BusinessObjects.CallableAction(CallableActionMode.None)>
        Public Sub CleanupCachedDocuments()

            MyBase.Application.FileManager.AttachmentManager.CleanupCachedDocuments(New OblaTec.BW2Browser.BusinessObjects.AttachmentManager.CleanupPolicy(False, TimeSpan.FromDays(0), True))
        End Sub

#End Region

#Region "Sync"

        Private Sub m_Portal_SecurityChanged() Handles m_Portal.SecurityChanged
            OnSecurityChanged()
        End Sub

        ''' <summary>
        ''' A full refresh reruns CheckSecurity on reload, and actions and toolbar are reset for the
        ''' new permissions.
        ''' </summary>
        Protected Overridable Sub OnSecurityChanged()
            NeedsRefresh = True
            Actions.Reset()
            CheckReadOnly()
            UpdateToolBar()
        End Sub

#End Region

        ''' <summary>
        ''' Identifier rows keep the caption from their query; other captions come from the cache by
        ''' view id, then by overview object. Pictures fall back to the open item, then to the
        ''' overview object.
        ''' </summary>
        Protected Sub UpdateTranslation(t As Table)
            For i As Integer = 0 To t.RowCount - 1

                Dim cap As String = String.Empty


                If CBool(t.GetValue(i, "RunTimeRestrictUpdateTranslation")) Then
                    cap = CStr(t.GetValue(i, "View_Caption"))
                End If

                If cap = "" Then cap = Portal.Cache.GetItemTextMedium(CLng(t.GetValue(i, "View_ID")))
                If cap = "" Then cap = Portal.Cache.GetItemTextMedium(CLng(t.GetValue(i, "View_Overview_BusinessObject_ID")))
                t.SetValue(i, "View_Caption", cap)

                Dim pic As String = CStr(t.GetValue(i, "View_Picturename"))
                If pic = "" Then pic = Portal.Cache.GetItemTextPictureName(CLng(t.GetValue(i, "View_Open_Item_ID")))
                If pic = "" Then pic = Portal.Cache.GetItemTextPictureName(CLng(t.GetValue(i, "View_Overview_BusinessObject_ID")))
                t.SetValue(i, "View_Picturename", pic)

            Next

        End Sub

        ''' <summary>
        ''' The application's start item is the main explorer. Secondary explorers skip identifier
        ''' nodes, expansion, module filtering and the refresher thread.
        ''' </summary>
        Public Overridable Function IsMainExplorer() As Boolean
            Return Me Is Application.StartItem
        End Function

        ''' <summary>
        ''' Returns Nothing when the control is missing.
        ''' </summary>
        Protected ReadOnly Property ContentHost() As Forms.FormHost
            Get
                Try
                    Return CType(Me.Host.Control("FormHostView"), OblaTec.BW2Browser.Forms.FormHost)
                Catch
                End Try
            End Get
        End Property

    End Class
End Namespace
