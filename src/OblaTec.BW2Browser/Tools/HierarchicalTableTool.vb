' Wraps a sorted copy of a parent/child table and answers tree questions about it, such as
' children, descendants, ancestors, levels and siblings. It also turns drag-and-drop moves into
' SQL statements queued on a DBScript. The constructors compute a "BW2Level" column and sort rows
' by order, level and ID, and the navigation methods depend on that sort because they read sibling
' order straight from row order. DropAs splits a move into UpdateOrder, UpdateParent and
' UpdateParentPath, which write to the target set by the constructors or PrepareDrop, using any
' per-BOID order storage from AddAlternativeOrderTable. None of the drop methods change the
' in-memory rows, so every step still sees the tree as it was before the move, and Option Compare
' Text makes every string "=" and "<>" here case-insensitive.
Option Compare Text

Imports System.Collections.Specialized
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Controls
Imports Nortavex.Shared
Imports TableUtilities
Imports OblaTec.BW2Global

Namespace Tools

    Public Class HierarchicalTableTool
        ''' <summary>
        ''' Shared zero-length array that GetParentIDs returns for unknown IDs, top-level rows and
        ''' ancestor chains with a missing row.
        ''' </summary>
        Shared EmptyIDs() As Long = {}
        ''' <summary>
        ''' Set only by the TreeGrid constructors; when present, UpdateParent takes the business
        ''' object GUID from it.
        ''' </summary>
        Dim m_TG As TreeGrid
        Dim m_Table As Table
        Dim m_Portal As Portal
        Dim m_IDColumn As String
        Dim m_ParentColumn As String
        Dim m_OrderColumn As String
        Private m_BOIDColumn As String
        ''' <summary>
        ''' Starting style for UpdateOrder; even with CalculateOrder, UpdateOrder switches to
        ''' renumbering for some column types, for targets missing from the table, and when a
        ''' calculated order falls to the minimum.
        ''' </summary>
        Dim m_OrderStyle As TableUtilities.LevelOrder.OrderStyle = TableUtilities.LevelOrder.OrderStyle.CalculateOrder
        ''' <summary>
        ''' Target of the UPDATE statements for parent and parent path: table name, key column,
        ''' parent column and path column, set by the second constructor or by PrepareDrop; an empty
        ''' path column turns path updates off.
        ''' </summary>
        Dim m_UpdateTableName As String
        Dim m_UpdateIDColumn As String
        Dim m_UpdateParentColumn As String
        Private m_UpdateParentPathColumn As String

        ''' <summary>
        ''' Alternative order storage per business object ID, keyed "TN.&lt;boid&gt;" for the table,
        ''' "CN.&lt;boid&gt;" for the order column and "ID.&lt;boid&gt;" for the key column; entries
        ''' under BOID 0 serve as the default for BOIDs without their own.
        ''' </summary>
        Private m_htOrder As New StringDictionary
        ''' <summary>
        ''' Levels are computed on the clone and written into its "BW2Level" column, which GetLevel
        ''' reads later; GetParentIDs expects a row at level N to have N - 1 ancestors.
        ''' </summary>
        Public Sub New(Portal As Portal, t As Table, idcol As String, parentidcol As String, ordercol As String)
            Me.m_Portal = Portal
            Me.m_Table = t.Clone
            Me.m_IDColumn = idcol
            Me.m_ParentColumn = parentidcol
            Me.m_OrderColumn = ordercol
            TableUtilities.UpdateLevelOrder(Me.m_Table, idcol, parentidcol, "BW2Level", ordercol, True)
            ' Sorting by the order column first, then level and ID, puts siblings in display order
            ' among the rows; GetChildren, GetFirstChildID, GetLastChildID and both sibling
            ' lookups read that row order directly, so changing the sort changes which node counts
            ' as first, last, next or previous.
            Me.Table.SortIndexes.Clear()
            Me.Table.SortIndexes.Add(ordercol, False, SortAsDataTypes.asNormal)
            Me.Table.SortIndexes.Add("BW2Level", False, SortAsDataTypes.asNormal)
            Me.Table.SortIndexes.Add(idcol, False, SortAsDataTypes.asNormal)
            Me.Table.Sort()
        End Sub

        ''' <summary>
        ''' Same as the first constructor plus an explicit update target; the update key and parent
        ''' columns are taken to have the same names as the in-memory ID and parent columns.
        ''' </summary>
        Public Sub New(Portal As Portal, Table As Table, TableName As String, IDColumn As String, ParentColumn As String, OrderColumn As String, Optional ParentPathColumn As String = "")
            Me.New(Portal, Table, IDColumn, ParentColumn, OrderColumn)
            Me.m_UpdateTableName = TableName
            Me.m_UpdateIDColumn = IDColumn
            Me.m_UpdateParentColumn = ParentColumn
            Me.m_UpdateParentPathColumn = ParentPathColumn
        End Sub

        ''' <summary>
        ''' Reads everything from the grid, then resolves the table to update from the configuration
        ''' by the ID column name; PrepareDrop leaves m_UpdateParentColumn empty, so UpdateParent
        ''' falls back to the grid's parent column.
        ''' </summary>
        Public Sub New(TG As TreeGrid)
            Me.New(TG.Container.ControlDataProvider.Portal, TG.InnerTable, TG.IDColumn, TG.ParentColumn, TG.LocalOrderColumn)
            Me.m_TG = TG
            Me.PrepareDrop(m_Portal.ConfigurationInfo.GetTableByColumn(Me.m_IDColumn), TG.BOIDColumn, TG.ParentPathColumn)
        End Sub

        ''' <summary>
        ''' Like the TreeGrid-only constructor, but builds the hierarchy from the given table t
        ''' instead of the grid's inner table.
        ''' </summary>
        Public Sub New(TG As BW2Browser.Controls.TreeGrid, t As Table)
            Me.New(TG.Container.ControlDataProvider.Portal, t, TG.IDColumn, TG.ParentColumn, TG.LocalOrderColumn)
            Me.m_TG = TG
            Me.PrepareDrop(m_Portal.ConfigurationInfo.GetTableByColumn(Me.m_IDColumn), TG.BOIDColumn, TG.ParentPathColumn)
        End Sub

        Public Property BOIDColumn As String
            Get
                Return Me.m_BOIDColumn
            End Get
            Set(ByVal value As String)
                Me.m_BOIDColumn = value
            End Set
        End Property


        ''' <summary>
        ''' Routes order updates for items of business object boid to another table; boid 0
        ''' registers the fallback GetOrderProperty uses when a BOID has no entry. The entries only
        ''' take effect once a BOID column is set through BOIDColumn or PrepareDrop.
        ''' </summary>
        Public Sub AddAlternativeOrderTable(boid As Long, OrderTableName As String, OrderTableIDColumnName As String, OrderTableOrderColumn As String)
            Me.m_htOrder("TN." & boid) = OrderTableName
            Me.m_htOrder("CN." & boid) = OrderTableOrderColumn
            Me.m_htOrder("ID." & boid) = OrderTableIDColumnName
        End Sub

        ''' <summary>
        ''' Sets where drop updates go. The update key column is always the in-memory ID column, an
        ''' empty BOIDColumn disables alternative order tables and GetBOID, and an empty
        ''' ParentPathColumn makes UpdateParentPath do nothing.
        ''' </summary>
        Public Sub PrepareDrop(TableName As String, Optional BOIDColumn As String = "", Optional ParentPathColumn As String = "")
            Me.m_UpdateParentPathColumn = ParentPathColumn
            Me.m_UpdateTableName = TableName
            Me.m_UpdateIDColumn = Me.m_IDColumn
            Me.m_BOIDColumn = BOIDColumn
        End Sub

        Public ReadOnly Property Table As Table
            Get
                Return Me.m_Table
            End Get
        End Property

        Public Property OrderStyle As TableUtilities.LevelOrder.OrderStyle
            Get
                Return Me.m_OrderStyle
            End Get
            Set(ByVal value As TableUtilities.LevelOrder.OrderStyle)
                Me.m_OrderStyle = value
            End Set
        End Property


        ''' <summary>
        ''' Returns the given IDs plus their direct children in ascending order, since SortedList
        ''' keeps its keys sorted. Seeds are marked 1 and found children 2, and only parents marked
        ''' 1 match, so the single pass never goes below one level; an absent key reads as Nothing,
        ''' which CInt turns into 0. Example: ids {5} with rows 7 (parent 5) and 9 (parent 7) gives
        ''' {5, 7}.
        ''' </summary>
        Public Function CollectChildren(ParamArray ids() As Long) As Long()
            Dim ht As New SortedList
            For Each Id As Long In ids
                ht(Id) = 1
            Next
            For i As Integer = 0 To Me.Table.RowCount - 1
                If CInt(ht(CLng(Me.Table.GetValue(i, Me.m_ParentColumn)))) = 1 Then
                    ht(CLng(Me.Table.GetValue(i, Me.m_IDColumn))) = 2
                End If
            Next
            CollectChildren = New Long(ht.Count - 1) {}
            For i As Integer = 0 To ht.Count - 1
                CollectChildren.SetValue(ht.GetKey(i), i)
            Next
        End Function

        ''' <summary>
        ''' Returns only the direct children, without the seed IDs, in table row order, which is
        ''' sibling order within each parent.
        ''' </summary>
        Public Function CollectChildrenExclusive(ParamArray ids() As Long) As Long()
            Dim ht As New Hashtable
            Dim al As New ArrayList
            For Each Id As Long In ids
                ht(Id) = 1
            Next
            For i As Integer = 0 To Me.Table.RowCount - 1
                If CInt(ht(CLng(Me.Table.GetValue(i, Me.m_ParentColumn)))) = 1 Then
                    Dim NewID As Long = Me.Table.GetValue(i, Me.m_IDColumn)
                    ht(NewID) = 2
                    al.Add(NewID)
                End If
            Next
            CollectChildrenExclusive = New Long(al.Count - 1) {}
            al.CopyTo(CollectChildrenExclusive)
        End Function

        ''' <summary>
        ''' Returns the seed IDs plus all their descendants in ascending ID order; the private
        ''' CollectChildren overload does the walk.
        ''' </summary>
        Public Function CollectChildrenRecursive(ParamArray ids() As Long) As Long()
            Dim ht As New SortedList
            For Each Id As Long In ids
                ht(Id) = 1
            Next
            Call CollectChildren(ht, Nothing)
            CollectChildrenRecursive = New Long(ht.Count - 1) {}
            For i As Integer = 0 To ht.Count - 1
                CollectChildrenRecursive.SetValue(ht.GetKey(i), i)
            Next
        End Function

        ''' <summary>
        ''' Returns only the descendants, without the seeds, in the order they were found: pass by
        ''' pass, and in row order within each pass.
        ''' </summary>
        Public Function CollectChildrenExclusiveRecursive(ParamArray ids() As Long) As Long()
            Dim ht As New SortedList
            Dim al As New ArrayList
            For Each Id As Long In ids
                ht(Id) = 1
            Next
            Call CollectChildren(ht, al)
            CollectChildrenExclusiveRecursive = New Long(al.Count - 1) {}
            al.CopyTo(CollectChildrenExclusiveRecursive)
        End Function

        ''' <summary>
        ''' Repeats full scans of the table until a pass adds no ID, so descendants whose rows come
        ''' before their parent's row are caught in a later pass. Collected IDs are skipped, so each
        ''' ID is added once and the loop ends even if parent links form a cycle. Example: rows
        ''' ordered 9 (parent 7), 7 (parent 5) with seed 5: pass one adds 7, pass two adds 9, pass
        ''' three adds nothing and stops, and al holds {7, 9}.
        ''' </summary>
        Private Sub CollectChildren(ByVal ht As SortedList, ByVal al As ArrayList)
            Dim previous As Integer
            Do
                previous = ht.Count
                For i As Integer = 0 To Me.Table.RowCount - 1
                    Dim CurrentChildID As Long = Me.Table.GetValue(i, Me.m_IDColumn)
                    If Not ht.ContainsKey(CurrentChildID) Then
                        Dim ParentID As Long = Me.Table.GetValue(i, Me.m_ParentColumn)
                        If ht.ContainsKey(ParentID) Then
                            ht(CurrentChildID) = 1
                            If al IsNot Nothing Then al.Add(CurrentChildID)
                        End If
                    End If
                Next
            Loop While ht.Count > previous
        End Sub

        ''' <summary>
        ''' Returns the value of ColumnName in the row whose ID column equals ID, or Nothing when no
        ''' such row exists.
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough()> _
        Public Function LookupValue(ID As Long, ColumnName As String) As Object
            Dim index As Integer = m_Table.GetRowIndex(ID, m_IDColumn)
            If index < 0 Then
                Return Nothing
            Else
                Return m_Table.GetValue(index, ColumnName)
            End If
        End Function

        ''' <summary>
        ''' Same lookup as LookupValue, but in another table, which must have a column named like
        ''' this tool's ID column.
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough()> _
        Public Function LookupTableValue(table As Table, ID As Long, ColumnName As String) As Object
            Dim index As Integer = table.GetRowIndex(ID, m_IDColumn)
            If index < 0 Then
                Return Nothing
            Else
                Return table.GetValue(index, ColumnName)
            End If
        End Function


        ''' <summary>
        ''' Returns the row index of ID in the sorted copy, negative when absent, as the callers
        ''' here check.
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough()> _
        Public Function GetRowIndex(ID As Long) As Integer
            Return m_Table.GetRowIndex(ID, m_IDColumn)
        End Function

        ''' <summary>
        ''' Writes into the in-memory copy only, produces no SQL, and does nothing for an unknown
        ''' ID.
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough()> _
        Public Sub SetValue(ID As Long, ColumnName As String, Value As Object)
            Dim index As Integer = m_Table.GetRowIndex(ID, m_IDColumn)
            If index < 0 Then
                Return
            End If
            m_Table.SetValue(index, ColumnName, Value)
        End Sub

        ''' <summary>
        ''' Works like SetValue, for another table keyed by a column with this tool's ID column
        ''' name.
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough()> _
        Public Sub SetTableValue(table As Table, ID As Long, ColumnName As String, Value As Object)
            Dim index As Integer = table.GetRowIndex(ID, m_IDColumn)
            If index < 0 Then
                Return
            End If
            table.SetValue(index, ColumnName, Value)
        End Sub

        ''' <summary>
        ''' Bounds-checked row access: an out-of-range index gives Nothing instead of an error.
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough()> _
        Public Function GetValue(index As Integer, ColumnName As String) As Object
            If index < 0 OrElse index >= m_Table.RowCount Then
                Return Nothing
            Else
                Return m_Table.GetValue(index, ColumnName)
            End If
        End Function

        ''' <summary>
        ''' Returns 0, the Long default, both when the row is missing and when no BOID column is
        ''' set, since the function then ends without a Return.
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough()> _
        Public Function GetBOID(ByVal ID As Long) As Long
            If Me.m_BOIDColumn <> "" Then
                Dim index As Integer = m_Table.GetRowIndex(ID, m_IDColumn)
                If index < 0 Then
                    Return 0
                Else
                    Return CLng(m_Table.GetValue(index, Me.m_BOIDColumn))
                End If
            End If
        End Function

        ''' <summary>
        ''' Builds the path from the source to the target through their lowest shared ancestor.
        ''' SourceIDs and TargetIDs are root-first ancestor lists, the target's with the target
        ''' itself appended, and x is the length of their shared prefix. The result holds the
        ''' source's ancestors below that prefix nearest first, then the target and its ancestors
        ''' below the prefix, then the shared ancestors nearest first with the root last.
        ''' </summary>
        Public Function GetParentIDsBetween(SourceID As Long, TargetID As Long, DropIntention As DropIntention) As Long()
            Dim DropAsChild As Boolean = DropIntention = DropIntention.DropAsFirstChild OrElse DropIntention = DropIntention.DropAsLastChild
            ' First, get path of Source item
            Dim SourceIDs() As Long = GetParentIDs(SourceID)

            ' Second, get path of Target item
            Dim TargetIDs() As Long = GetParentIDs(TargetID)
            If TargetID <> 0 Then ReDim Preserve TargetIDs(TargetIDs.Length)
            If TargetID <> 0 Then TargetIDs(TargetIDs.GetUpperBound(0)) = TargetID

            'find first common position
            Dim x As Integer = 0
            ' When no element differs, the For loop leaves x one past the shorter upper bound, so
            ' a list that is a prefix of the other counts fully as shared; when either list is
            ' empty the loop does not run and x stays 0.
            For x = 0 To Math.Min(SourceIDs.GetUpperBound(0), TargetIDs.GetUpperBound(0))
                If SourceIDs(x) <> TargetIDs(x) Then Exit For
            Next

            ' Then, Merge diverging lists to get list of common parent until first common parent found(but starting from end of lists)
            Dim al(TargetIDs.Length + SourceIDs.Length - x - 1) As Long

            ' Example: source 10 with ancestors {1, 2} and target 20 with ancestors {1, 3}:
            ' TargetIDs is {1, 3, 20}, x is 1, al has 3 + 2 - 1 = 4 slots, and the loops fill it
            ' as {2, 20, 3, 1}.
            Dim SourceTopIndex As Integer = SourceIDs.GetUpperBound(0)
            Dim TargetTopIndex As Integer = TargetIDs.GetUpperBound(0)
            ' Fills slots 0 to SourceTopIndex - x with the source's unshared ancestors in reverse,
            ' nearest first.
            For i = x To SourceTopIndex
                al(i - x) = SourceIDs(SourceTopIndex - i + x)
            Next

            ' Continues right after the source part, writing the target side in reverse, starting
            ' with the target itself.
            For i = x To TargetTopIndex
                al(i - x + SourceTopIndex - x + 1) = TargetIDs(TargetTopIndex - i + x)
            Next
            'add the rest of the source lists
            For i = x - 1 To 0 Step -1
                ' Puts the x shared ancestors in the last slots, nearest shared ancestor first,
                ' with the root in the final slot.
                al(al.GetUpperBound(0) - i) = SourceIDs(i)
            Next

            Return al
        End Function

        ''' <summary>
        ''' Returns the root-first ancestor list the source will have after the drop: the target's
        ''' ancestors, plus the target itself for child drops; a TargetID of 0 appends nothing.
        ''' </summary>
        Public Function GetNewParentIDs(SourceID As Long, TargetID As Long, DropIntention As DropIntention) As Long()
            Dim DropAsChild As Boolean = DropIntention = DropIntention.DropAsFirstChild OrElse DropIntention = DropIntention.DropAsLastChild

            ' Second, get path of Target item
            Dim TargetIDs() As Long = GetParentIDs(TargetID)
            If TargetID <> 0 Then
                If DropAsChild Then
                    ReDim Preserve TargetIDs(TargetIDs.Length)
                    TargetIDs(TargetIDs.GetUpperBound(0)) = TargetID
                End If
            End If
            Return TargetIDs
        End Function

        ''' <summary>
        ''' For sibling drops, and for TargetID 0, the new parent is the target's parent, which
        ''' GetParentID reports as 0 for unknown IDs.
        ''' </summary>
        Public Function GetNewParentID(SourceID As Long, TargetID As Long, DropIntention As DropIntention) As Long
            'get the new parentid of source after drop
            Dim DropAsChild As Boolean = DropIntention = DropIntention.DropAsFirstChild OrElse DropIntention = DropIntention.DropAsLastChild
            If TargetID <> 0 AndAlso DropAsChild Then
                Return TargetID
            Else
                Return GetParentID(TargetID)
            End If
        End Function

        ''' <summary>
        ''' Returns the new ancestor list as a ";"-separated string, the same separator
        ''' UpdateParentPath uses when it extends paths for descendants.
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough()> _
        Public Function GetNewParents(SourceID As Long, TargetID As Long, DropIntention As DropIntention) As String
            Return TextConverter.Join(Me.GetNewParentIDs(SourceID, TargetID, DropIntention), ";")
        End Function


        ''' <summary>
        ''' Counts rows whose parent equals idval with a full scan; ID 0 counts the rows whose
        ''' parent value is 0.
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough()> _
        Public Function GetChildCount(ByVal idval As Long) As Integer
            Dim ct As Integer = 0
            For i = 0 To Me.Table.RowCount - 1
                If CType(Me.Table.GetValue(i, Me.m_ParentColumn), Long) = idval Then
                    ct += 1
                End If
            Next

            Return ct
        End Function
        ''' <summary>
        ''' Returns the direct children in row order, which after the constructor's sort is sibling
        ''' order; RecalculateOrder and UpdateOrder take sibling positions from this order.
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough()> _
        Public Function GetChildren(id As Long) As Long()
            Dim lst As New ArrayList
            For i As Integer = 0 To Me.Table.RowCount - 1
                If CType(Me.Table.GetValue(i, Me.m_ParentColumn), Long) = id Then
                    lst.Add(CType(Me.Table.GetValue(i, Me.m_IDColumn), Long))
                End If
            Next
            Return lst.ToArray(GetType(Long))
        End Function

        ''' <summary>
        ''' Returns 0 for an unknown ID, because Return Nothing in a Long function yields 0, so
        ''' callers cannot tell an unknown ID from a top-level row.
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough()> _
        Public Function GetParentID(ID As Long) As Long
            Dim RowIndex As Integer = m_Table.GetRowIndex(ID, m_IDColumn)
            If RowIndex < 0 OrElse RowIndex >= m_Table.RowCount Then
                Return Nothing
            End If
            Return CType(m_Table.GetValue(RowIndex, m_ParentColumn), Long)
        End Function

        ''' <summary>
        ''' Builds the ";"-joined ancestors of ID. Each ancestor is stored at slot level - 1 of an
        ''' array sized by ID's own level - 1, so the root comes first, and the walk stops at parent
        ''' 0 or at a parent with no row. Example: an ID at level 3 with parent 7 (level 2) and
        ''' grandparent 5 (level 1) gives "5;7".
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough()> _
        Private Function GetParents(ID As Long) As String
            Dim RowIndex As Integer = m_Table.GetRowIndex(ID, m_IDColumn)
            If RowIndex < 0 Then
                Return ""
            End If
            ' GetLevel receives an Integer here, so the private row-index overload runs, not the
            ' public ID overload.
            Dim s(GetLevel(RowIndex) - 1) As String
            Dim ParentID As Long = CType(m_Table.GetValue(RowIndex, m_ParentColumn), Long)
            If ParentID <> 0 Then
                RowIndex = m_Table.GetRowIndex(ParentID, m_IDColumn)
                While RowIndex >= 0
                    Dim Level As Integer = GetLevel(RowIndex)
                    s(Level - 1) = ParentID
                    ParentID = CType(m_Table.GetValue(RowIndex, m_ParentColumn), Long)
                    If ParentID = 0 Then Exit While
                    RowIndex = m_Table.GetRowIndex(ParentID, m_IDColumn)
                End While
            End If
            Return Join(s, ";")
        End Function

        ''' <summary>
        ''' Returns the Level - 1 ancestors of id, root first, filling the array from the end while
        ''' walking up the parent links. If any ancestor row is missing, the result is EmptyIDs
        ''' rather than a partial path. Example: a level 3 row with parent 7, whose parent is 5,
        ''' gives {5, 7}.
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough()> _
        Public Function GetParentIDs(ByVal id As Long) As Long()
            Dim index As Integer = m_Table.GetRowIndex(id, m_IDColumn)
            If index < 0 Then
                Return EmptyIDs
            End If
            Dim Level As Integer = GetLevel(index)
            If Level < 2 Then
                Return EmptyIDs
            End If

            Dim l(Level - 2) As Long ' Root Parent is included in level
            Dim ParentID As Long = CType(m_Table.GetValue(index, m_ParentColumn), Long)
            For i = 0 To l.GetUpperBound(0)
                l(l.GetUpperBound(0) - i) = ParentID
                index = m_Table.GetRowIndex(ParentID, m_IDColumn)
                If index < 0 Then
                    Return EmptyIDs
                End If
                ParentID = CType(m_Table.GetValue(index, m_ParentColumn), Long)
            Next
            Return l
        End Function

        ''' <summary>
        ''' Finds the last child in row order by scanning from the end; returns 0 when ID is
        ''' unknown, or when it has no children because the function then ends without a Return.
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough()> _
        Public Function GetLastChildID(ID As Long) As Long
            If m_Table.GetRowIndex(ID, m_IDColumn) < 0 Then
                Return Nothing
            End If
            For i As Integer = Me.Table.RowCount - 1 To 0 Step -1
                If CType(Me.Table.GetValue(i, Me.m_ParentColumn), Long) = ID Then
                    Return CType(Me.Table.GetValue(i, Me.m_IDColumn), Long)
                End If
            Next
        End Function

        ''' <summary>
        ''' Finds the first child in row order; returns 0 when ID is unknown or childless, for the
        ''' same reasons as GetLastChildID.
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough()> _
        Public Function GetFirstChildID(ID As Long) As Long
            If m_Table.GetRowIndex(ID, m_IDColumn) < 0 Then
                Return Nothing
            End If
            For i As Integer = 0 To Me.Table.RowCount - 1
                If CType(Me.Table.GetValue(i, Me.m_ParentColumn), Long) = ID Then
                    Return CType(Me.Table.GetValue(i, Me.m_IDColumn), Long)
                End If
            Next
        End Function

        ''' <summary>
        ''' Reads the level from the "BW2Level" column written by the constructor; a negative row
        ''' index gives 0. Overload resolution picks this version for Integer arguments and the
        ''' public one for Long, so the argument's type decides whether it is read as a row index or
        ''' as an ID.
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough()> _
        Private Function GetLevel(ByVal RowIndex As Integer) As Integer
            If RowIndex < 0 Then
                Return 0
            Else
                Return CType(m_Table.GetValue(RowIndex, "BW2Level"), Integer)
            End If
        End Function

        ''' <summary>
        ''' Returns 0 for an unknown ID, since Return Nothing yields 0 here.
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough()> _
        Public Function GetLevel(ByVal id As Long) As Integer
            Dim RowIndex As Integer = m_Table.GetRowIndex(id, m_IDColumn)
            If RowIndex < 0 OrElse RowIndex >= m_Table.RowCount Then
                Return Nothing
            End If
            Return GetLevel(RowIndex)
        End Function

        ''' <summary>
        ''' Returns the first row after ID's row with the same parent, which by the sort is the next
        ''' sibling; returns 0 when there is none or ID is unknown, and CreateExpandedHierarchy
        ''' relies on that 0 to stop.
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough()> _
        Public Function GetNextSiblingID(ByVal ID As Long) As Long
            Dim idx As Integer = m_Table.GetRowIndex(ID, m_IDColumn)
            If idx < 0 Then
                Return Nothing
            End If
            Dim ParentID As Long = GetParentID(ID)
            Dim idx2 As Integer
            For idx2 = idx + 1 To m_Table.RowCount - 1
                If CType(Me.Table.GetValue(idx2, Me.m_ParentColumn), Long) = ParentID Then
                    Return CType(m_Table.GetValue(idx2, m_IDColumn), Long)
                End If
            Next
        End Function

        ''' <summary>
        ''' Mirrors GetNextSiblingID, scanning upward; returns 0 when ID is the first child or
        ''' unknown.
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough()> _
        Public Function GetPreviousSiblingID(ByVal ID As Long) As Long
            Dim idx As Integer = m_Table.GetRowIndex(ID, m_IDColumn)
            If idx < 0 Then
                Return Nothing
            End If
            Dim ParentID As Long = GetParentID(ID)
            Dim idx2 As Integer
            For idx2 = idx - 1 To 0 Step -1
                If CType(Me.Table.GetValue(idx2, Me.m_ParentColumn), Long) = ParentID Then
                    Return CType(m_Table.GetValue(idx2, m_IDColumn), Long)
                End If
            Next
        End Function

        ''' <summary>
        ''' Queues the statements for one move on dbs; intentions other than the four handled values
        ''' queue nothing. The in-memory table is not changed, so this tool still describes the old
        ''' tree afterwards.
        ''' </summary>
        Public Sub DropAs(ByVal dbs As DBScript, SourceID As Long, TargetID As Long, DropIntention As DropIntention)
            Select Case DropIntention
                Case DropIntention.DropAsFirstChild, DropIntention.DropAsLastChild
                    DropAsChild(dbs, SourceID, TargetID, DropIntention)
                Case DropIntention.DropAfter, DropIntention.DropBefore
                    DropAsSibling(dbs, SourceID, TargetID, DropIntention)
            End Select
        End Sub

        ''' <summary>
        ''' NextTargetID is the target's existing last or first child, or 0 when it has none.
        ''' UpdateOrder runs before UpdateParent and UpdateParentPath, which compare against the old
        ''' parent still held in memory, so both skip their work when the source already sits under
        ''' TargetID.
        ''' </summary>
        Private Sub DropAsChild(ByVal dbs As DBScript, SourceID As Long, TargetID As Long, DropIntention As DropIntention)
            Dim NextTargetID As Long = 0
            Select Case DropIntention
                Case DropIntention.DropAsLastChild
                    NextTargetID = GetLastChildID(TargetID)
                Case DropIntention.DropAsFirstChild
                    NextTargetID = GetFirstChildID(TargetID)
            End Select
            UpdateOrder(dbs, SourceID, TargetID, NextTargetID, DropIntention) 'parent id have to exist (even itself)
            UpdateParent(dbs, SourceID, TargetID)
            UpdateParentPath(dbs, SourceID, TargetID, DropIntention, TargetID)
        End Sub

        ''' <summary>
        ''' For DropAfter the neighbour is the sibling following the target, and for DropBefore the
        ''' one preceding it; the source's new parent is the target's current parent.
        ''' </summary>
        Private Sub DropAsSibling(ByVal dbs As DBScript, SourceID As Long, TargetID As Long, DropIntention As DropIntention)
            Dim NextTargetID As Long = 0
            Select Case DropIntention
                Case DropIntention.DropAfter
                    NextTargetID = GetNextSiblingID(TargetID)
                Case DropIntention.DropBefore
                    NextTargetID = GetPreviousSiblingID(TargetID)
            End Select


            UpdateOrder(dbs, SourceID, TargetID, NextTargetID, DropIntention)
            UpdateParent(dbs, SourceID, GetParentID(TargetID))
            UpdateParentPath(dbs, SourceID, TargetID, DropIntention, GetParentID(TargetID))
        End Sub

        ''' <summary>
        ''' Looks up the alternative order entry with prefix "TN.", "CN." or "ID." for the BOID of
        ''' id, falling back to the BOID 0 entry. It yields Nothing when no BOID column is set or id
        ''' is unknown, and VB string comparison treats Nothing as equal to "", so the callers below
        ''' then use their defaults.
        ''' </summary>
        Private Function GetOrderProperty(id As Long, prefix As String) As String
            If Me.m_BOIDColumn <> "" Then
                Dim index As Integer = m_Table.GetRowIndex(id, m_IDColumn)
                If index < 0 Then Return Nothing
                Dim BOID As Long = CLng(m_Table.GetValue(index, Me.m_BOIDColumn))
                Dim OrderTableName As String = m_htOrder(prefix & BOID)
                If OrderTableName = "" Then OrderTableName = m_htOrder(prefix & "0")
                Return OrderTableName
            End If
        End Function
        ''' <summary>
        ''' Returns the table for order updates of id: the BOID-specific table if one is registered,
        ''' else the update table.
        ''' </summary>
        Private Function GetOrderTable(id As Long) As String
            Dim ordertable As String = Me.GetOrderProperty(id, "TN.")
            If ordertable = "" Then ordertable = Me.m_UpdateTableName
            Return ordertable
        End Function
        ''' <summary>
        ''' Returns the order column for id: the BOID-specific column if one is registered, else the
        ''' in-memory order column.
        ''' </summary>
        Private Function GetOrderColumn(id As Long) As String
            Dim ordertable As String = Me.GetOrderProperty(id, "CN.")
            If ordertable = "" Then ordertable = Me.m_OrderColumn
            Return ordertable
        End Function

        ''' <summary>
        ''' Returns the key column used in the WHERE clause of order updates: the BOID-specific one,
        ''' else the in-memory ID column.
        ''' </summary>
        Private Function GetOrderIDColumn(id As Long) As String
            Dim ordertable As String = Me.GetOrderProperty(id, "ID.")
            If ordertable = "" Then ordertable = Me.m_IDColumn
            Return ordertable
        End Function


        ''' <summary>
        ''' Rewrites the stored ancestor path of the source and its whole subtree, but only when a
        ''' path column is set and the parent really changes. Children come from the in-memory
        ''' table, which still holds the subtree as it was before the move; the subtree moves as a
        ''' whole, so that structure stays valid.
        ''' </summary>
        Private Sub UpdateParentPath(ByVal dbs As DBScript, SourceID As Long, TargetID As Long, DropIntention As DropIntention, NewParentID As Long)
            If Me.m_UpdateParentPathColumn = "" Then Exit Sub
            Dim OldParentID As Long = GetParentID(SourceID)
            If OldParentID = NewParentID Then Exit Sub
            Dim path As String = GetNewParents(SourceID, TargetID, DropIntention)
            UpdateStatement(dbs, SourceID, Me.m_UpdateTableName, Me.m_UpdateParentPathColumn, Me.m_UpdateIDColumn, path)
            ' Each descendant's path is its parent's path plus the parent's ID. Example: new path
            ' "1;3" for source 10 stores "1;3" on 10, "1;3;10" on its child 11 and "1;3;10;11" on
            ' 11's children; an empty path, for a move to the top, gives "10" for the child.
            If path <> "" Then path &= ";"
            path &= SourceID
            Dim children() As Long = GetChildren(SourceID)
            For Each nextsource As Long In children
                UpdateParentPath(dbs, nextsource, path)
            Next
        End Sub

        ''' <summary>
        ''' Writes path to SourceID, then passes path extended by SourceID to every child; the
        ''' recursion is as deep as the subtree.
        ''' </summary>
        Private Sub UpdateParentPath(ByVal dbs As DBScript, SourceID As Long, path As String)
            UpdateStatement(dbs, SourceID, Me.m_UpdateTableName, Me.m_UpdateParentPathColumn, Me.m_UpdateIDColumn, path)
            If path <> "" Then path &= ";"
            path &= SourceID
            Dim children() As Long = GetChildren(SourceID)
            For Each nextsource As Long In children
                UpdateParentPath(dbs, nextsource, path)
            Next
        End Sub

        ''' <summary>
        ''' Returns the midpoint of two neighbouring orders, or MinValue itself when they lie within
        ''' MinValue of each other; UpdateOrder treats a result of MinValue or less as a signal to
        ''' renumber. Example: 1 and 2 give 1.5, while 1 and 1.000005 give 0.00001.
        ''' </summary>
        Private Function GetCalculatedOrder(Order As Double, NextOrder As Double, MinValue As Double) As Double
            If Math.Abs(Order - NextOrder) <= MinValue Then Return MinValue
            Return ((Order + NextOrder) / 2.0)
        End Function

        ''' <summary>
        ''' Renumbers the target's siblings 1, 2, 3 and so on, giving the source the slot just
        ''' before the target (before = True) or just after it. offset tracks how far later siblings
        ''' move: minus one after passing the source's old slot, plus one after the target to make
        ''' room. Values are written only when they differ from the current ones. Example, after:
        ''' siblings A, B, C, D at 1 to 4, with source B and target D, gives A 1, C 2, D 3, B 4.
        ''' </summary>
        Private Sub RecalculateOrder(ByVal dbs As DBScript, SourceID As Long, TargetID As Long, Optional before As Boolean = False)
            Dim id As Long
            Dim siblings() As Long
            Dim seek As Integer
            Dim offset As Integer
            Dim newpos As Integer
            Dim oldpos As Integer
            Dim oldcolumn As String

            siblings = Me.GetChildren(Me.GetParentID(TargetID))
            offset = 0

            ' With no target, a before drop puts the source first and shifts every sibling down by
            ' one. Otherwise the source goes last: at Length when its parent is already 0, so its
            ' own slot is closed up, and at Length + 1 when it comes from elsewhere.
            If TargetID = 0 Then
                If before Then
                    'insert as first in the list
                    newpos = 1
                    offset = 1
                ElseIf Me.GetParentID(SourceID) = 0 Then
                    newpos = siblings.Length
                Else
                    newpos = siblings.Length + 1
                End If
            End If

            For oldpos = 0 To siblings.GetUpperBound(0)
                id = siblings(oldpos)
                seek = oldpos + 1 + offset

                If id = SourceID Then
                    offset = offset - 1
                Else
                    ' Example, before: siblings A, B, C, D, with source D and target B: B's offset
                    ' becomes 1, so B moves to 3 and C to 4, and the source gets 2, B's old slot.
                    If id = TargetID Then
                        offset = offset + 1
                        If before Then
                            seek = oldpos + 1 + offset
                            newpos = oldpos + 1 + offset - 1
                        Else
                            newpos = oldpos + 1 + offset
                        End If
                    End If

                    ' Each sibling's order is read and written through its own BOID-specific
                    ' column and table, so siblings of different business objects can be stored in
                    ' different places.
                    oldcolumn = Me.GetOrderColumn(id)
                    If CDec(Me.LookupValue(id, oldcolumn)) <> seek Then
                        Me.UpdateStatement(dbs, id, Me.GetOrderTable(id), oldcolumn, Me.GetOrderIDColumn(id), seek)
                    End If
                End If
            Next
            oldcolumn = Me.GetOrderColumn(SourceID)
            If CDec(Me.LookupValue(SourceID, oldcolumn)) <> newpos Then
                Me.UpdateStatement(dbs, SourceID, Me.GetOrderTable(SourceID), oldcolumn, Me.GetOrderIDColumn(SourceID), newpos)
            End If
        End Sub

        ''' <summary>
        ''' Maps the intention to an anchor sibling: for child drops, the target's first or last
        ''' child becomes the anchor, and when the target has no children nothing is renumbered.
        ''' </summary>
        Private Sub RecalculateOrder(ByVal dbs As DBScript, SourceID As Long, TargetID As Long, DropIntention As DropIntention)
            If DropIntention = DropIntention.DropAfter Then
                RecalculateOrder(dbs, SourceID, TargetID, False)
            ElseIf DropIntention = DropIntention.DropBefore Then
                RecalculateOrder(dbs, SourceID, TargetID, True)
            ElseIf DropIntention = DropIntention.DropAsFirstChild Then
                TargetID = Me.GetFirstChildID(TargetID)
                If TargetID <> 0 Then
                    RecalculateOrder(dbs, SourceID, TargetID, True)
                End If
            ElseIf DropIntention = DropIntention.DropAsLastChild Then
                TargetID = Me.GetLastChildID(TargetID)
                If TargetID <> 0 Then
                    RecalculateOrder(dbs, SourceID, TargetID, False)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Chooses between swapping two adjacent siblings, doing nothing, giving the source a
        ''' computed fractional order, or renumbering all siblings. The target's and neighbour's
        ''' orders are read from the in-memory order column, while writes go through the
        ''' BOID-specific column and table.
        ''' </summary>
        Private Sub UpdateOrder(ByVal DBS As DBScript, SourceID As Long, TargetID As Long, NextTargetID As Long, DropIntention As DropIntention)
            Dim OrderColumn As String = m_OrderColumn
            If OrderColumn = "" Then Exit Sub
            'Change order column type to calculate order to reset
            Dim TmpOrderStyle As TableUtilities.LevelOrder.OrderStyle = Me.m_OrderStyle
            ' The data types in the first Case force ResetOrder, and any other type keeps
            ' CalculateOrder; a configured ResetOrder style, or an order column missing from the
            ' table, also resets.
            If TmpOrderStyle = TableUtilities.LevelOrder.OrderStyle.CalculateOrder AndAlso m_Table.Columns(OrderColumn) Then
                Select Case m_Table.Columns.Column(OrderColumn).DataType
                    Case DataTypeEnum.tBoolean, DataTypeEnum.tString, DataTypeEnum.tString, DataTypeEnum.tString, DataTypeEnum.tString, DataTypeEnum.tUniqueID, DataTypeEnum.tDecimal
                        TmpOrderStyle = TableUtilities.LevelOrder.OrderStyle.ResetOrder
                    Case DataTypeEnum.tDecimal, DataTypeEnum.tDouble
                    Case Else
                        TmpOrderStyle = TableUtilities.LevelOrder.OrderStyle.CalculateOrder
                End Select
            Else
                TmpOrderStyle = TableUtilities.LevelOrder.OrderStyle.ResetOrder
            End If

            'check if target id is here (no inheritance involved)
            Dim TargetIndex As Integer = m_Table.GetRowIndex(TargetID, Me.m_IDColumn)
            ' A target absent from the in-memory rows has no order value to compute from, so only
            ' renumbering is possible.
            If TargetIndex < 0 Then
                'target not in list (animation scroll)
                TmpOrderStyle = TableUtilities.LevelOrder.OrderStyle.ResetOrder
            ElseIf DropIntention = DropIntention.DropAfter OrElse DropIntention = DropIntention.DropBefore Then
                'check if it is a shift - no need for order handling
                If Me.GetParentID(SourceID) = GetParentID(TargetID) Then
                    'children will be in order so positions are always consecutive number starting with 1
                    Dim children As Long() = Me.GetChildren(GetParentID(SourceID))
                    Dim sourcePos As Integer = System.Array.IndexOf(Of Long)(children, SourceID)
                    Dim targetPos As Integer = System.Array.IndexOf(Of Long)(children, TargetID)
                    ' AndAlso binds tighter than OrElse, so each side reads as intention plus
                    ' adjacency. Example: children A, B, C with source A, target B and DropAfter:
                    ' positions 0 and 1 are adjacent, so A and B just swap their order values and
                    ' nothing else is queued.
                    If DropIntention = DropIntention.DropAfter AndAlso sourcePos + 1 = targetPos OrElse DropIntention = DropIntention.DropBefore AndAlso sourcePos = targetPos + 1 Then
                        'for sure column is convertible to order since shift is only available then
                        Dim TargetOrder As Decimal = Me.m_Table.GetValue(TargetIndex, OrderColumn)
                        Dim SourceOrder As Decimal = Me.LookupValue(SourceID, OrderColumn)
                        Me.UpdateStatement(DBS, SourceID, Me.GetOrderTable(SourceID), Me.GetOrderColumn(SourceID), Me.GetOrderIDColumn(SourceID), TargetOrder)
                        Me.UpdateStatement(DBS, TargetID, Me.GetOrderTable(TargetID), Me.GetOrderColumn(TargetID), Me.GetOrderIDColumn(TargetID), SourceOrder)
                        Exit Sub
                    ElseIf DropIntention = DropIntention.DropAfter AndAlso sourcePos = targetPos + 1 OrElse DropIntention = DropIntention.DropBefore AndAlso sourcePos + 1 = targetPos Then
                        Exit Sub 'no change of position so no order change - the drop is simulated (on treegrid for example) and bo originally not moved so we do nothing
                    End If
                End If
            End If

            Select Case TmpOrderStyle
                Case TableUtilities.LevelOrder.OrderStyle.ResetOrder
                    Me.RecalculateOrder(DBS, SourceID, TargetID, DropIntention)
                Case TableUtilities.LevelOrder.OrderStyle.CalculateOrder
                    Dim OrderTable = Me.GetOrderTable(SourceID)
                    Dim OrderIDColumn = Me.GetOrderIDColumn(SourceID)

                    ' For child drops, TargetIDOrder is the new parent's order, and it is used
                    ' only when that parent has no children yet.
                    Dim TargetIDOrder As Decimal = CDec(m_Table.GetValue(TargetIndex, OrderColumn))

                    Dim MinOrderValue As Double = 0.00001
                    Dim newOrder As Double
                    ' With a neighbour, a first-child drop takes the midpoint between 0 and the
                    ' current first child, a last-child drop takes the current last child's order
                    ' plus 1, and sibling drops take the midpoint of target and neighbour.
                    ' Example: target 3 with next sibling 4 gives 3.5.
                    If NextTargetID <> 0 Then
                        'check if next id is here
                        Dim NextTargetIDOrder As Decimal = Me.LookupValue(NextTargetID, OrderColumn)
                        If DropIntention = DropIntention.DropAsFirstChild OrElse DropIntention = DropIntention.DropAsLastChild Then
                            If DropIntention = DropIntention.DropAsFirstChild Then
                                newOrder = Me.GetCalculatedOrder(0, NextTargetIDOrder, MinOrderValue)
                            Else
                                newOrder = NextTargetIDOrder + 1
                            End If
                        Else
                            newOrder = Me.GetCalculatedOrder(TargetIDOrder, NextTargetIDOrder, MinOrderValue)
                        End If
                    Else
                        ' Without a neighbour, a before drop takes the midpoint between 0 and the
                        ' target, and anything else takes the target's order plus 1; so a child
                        ' drop into a childless parent gets the parent's order plus 1.
                        If DropIntention = DropIntention.DropBefore Then
                            newOrder = Me.GetCalculatedOrder(0, TargetIDOrder, MinOrderValue)
                        Else
                            newOrder = TargetIDOrder + 1
                        End If
                    End If

                    ' A result at or below 0.00001 means the gap between neighbours is used up, or
                    ' the orders are not positive, so the siblings are renumbered instead.
                    If newOrder <= MinOrderValue Then
                        Me.RecalculateOrder(DBS, SourceID, TargetID, DropIntention)
                    Else
                        Me.UpdateStatement(DBS, SourceID, OrderTable, Me.GetOrderColumn(SourceID), OrderIDColumn, newOrder)
                    End If

            End Select
        End Sub

        ''' <summary>
        ''' Queues the parent change only when the in-memory parent differs, and stores a new parent
        ''' of 0 as NULL. The update column falls back to the in-memory parent column, and when
        ''' neither is set nothing is done.
        ''' </summary>
        Private Sub UpdateParent(ByVal DBS As DBScript, SourceID As Long, ParentID As Long)
            Dim OldParentID As Long = GetParentID(SourceID)
            If OldParentID = ParentID Then Exit Sub
            Dim ParentColumn As String = m_UpdateParentColumn
            If ParentColumn = "" Then ParentColumn = m_ParentColumn
            If ParentColumn = "" Then Exit Sub
            If ParentID = 0 Then
                Me.UpdateStatement(DBS, SourceID, Me.m_UpdateTableName, ParentColumn, Me.m_UpdateIDColumn, Nothing)
            Else
                Me.UpdateStatement(DBS, SourceID, Me.m_UpdateTableName, ParentColumn, Me.m_UpdateIDColumn, ParentID)
            End If

            ' The business object GUID comes from the grid when there is one, else from the portal
            ' cache by item ID; it decides whether the expanded structure table must follow the
            ' move.
            Dim boguid As String = ""
            If Me.m_TG IsNot Nothing Then boguid = Me.m_TG.DefaultBusinessObjectGUID
            If boguid = "" Then boguid = DBS.Portal.Cache.GetItemBOGUID(SourceID)

            If HasExpandedHierarchy(DBS.Portal, boguid) Then
                'remove old parents - add new parents except the old parents
                Me.ChangeExpandedHierarchyParents(DBS, ParentID, SourceID)

            End If
        End Sub

        Private Sub UpdateStatement(ByVal DBS As DBScript, ID As Long, TableName As String, ColumnName As String, IDColumnName As String, Value As Object)
            Dim SBSQL = "UPDATE " & TableName & " SET "
            If Value Is Nothing Then
                SBSQL &= ColumnName & "=NULL WHERE " & IDColumnName & " = " & ID
                DBS.AddSQL(SBSQL)
            ElseIf TypeOf (Value) Is String Then
                SBSQL &= ColumnName & "=@1 WHERE " & IDColumnName & " = " & ID
                DBS.AddSQL(SBSQL, CStr(Value))
            Else
                SBSQL &= ColumnName & "=" & CDBStr(Value) & " WHERE " & IDColumnName & " = " & ID
                DBS.AddSQL(SBSQL)
            End If
        End Sub


        ''' <summary>
        ''' Rebuilds the expanded structure for the row at index 0 and each following sibling of it,
        ''' stopping when GetNextSiblingID returns 0. Only row 0 and the rows sharing its parent are
        ''' walked here; deeper levels are reached through AddExpandedHierarchyFromNode.
        ''' </summary>
        Public Sub CreateExpandedHierarchy(ByVal dbs As DBScript)
            Dim ID As Long = CLng(Me.m_Table.GetValue(0, Me.m_IDColumn))  'as the table is ordered we take over everything without checking
            While ID <> 0
                'populate table
                Me.UpdateExpandedHierarchy(dbs, ID)
                ID = Me.GetNextSiblingID(ID)
            End While
        End Sub

        ''' <summary>
        ''' Deletes the stored pairs for ID's subtree and inserts them again from the in-memory
        ''' table. Parent 0 is passed, so ID gets only its self pair and no pairs linking it to
        ''' ancestors above it.
        ''' </summary>
        Public Sub UpdateExpandedHierarchy(ByVal dbs As DBScript, ID As Long)
            Me.RemoveExpandedHierarchy(dbs, ID)
            Me.AddExpandedHierarchyFromNode(dbs, 0, ID)
        End Sub

        ''' <summary>
        ''' Queues a node's rows before its children's, because each child's INSERT ... SELECT
        ''' copies the rows whose child is the parent. Leaf children skip the recursion, as they
        ''' have nothing below them.
        ''' </summary>
        Private Sub AddExpandedHierarchyFromNode(ByVal dbs As DBScript, ParentID As Long, ID As Long)
            AddExpandedHierarchy(dbs, ParentID, ID)
            Dim children() As Long = GetChildren(ID)
            For Each child As Long In children
                If GetChildCount(child) > 0 Then AddExpandedHierarchyFromNode(dbs, ID, child) Else AddExpandedHierarchy(dbs, ID, child)
            Next
        End Sub

        ''' <summary>
        ''' Adds ID to tbw2ExpandedStructures: first the pair (ID, ID), then one pair (ancestor, ID)
        ''' for every row whose child is ParentID, which through ParentID's own self pair includes
        ''' (ParentID, ID). ResolveID arguments are replaced by the SQL text their ResolverString
        ''' returns. Example: parent 5 stored with (1, 5) and (5, 5) makes adding 9 produce (9, 9),
        ''' (1, 9) and (5, 9).
        ''' </summary>
        Public Shared Sub AddExpandedHierarchy(ByVal DBS As DBScript, ParentID As Object, ID As Object)
            Dim IDResolver As String = ""
            If TypeOf (ID) Is BusinessObjects.ResolveID Then
                IDResolver = CType(ID, BusinessObjects.ResolveID).ResolverString(DBS)
            Else
                IDResolver = ID
            End If
            Dim SBSQL = "INSERT INTO tbw2ExpandedStructures (ExpandedStructure_Parent_Item_ID, ExpandedStructure_Child_Item_ID)  VALUES (" & IDResolver & ", " & IDResolver & ")"
            DBS.AddSQL(SBSQL)

            Dim ParentIDResolver As String = ""
            If TypeOf (ParentID) Is BusinessObjects.ResolveID Then
                ParentIDResolver = CType(ParentID, BusinessObjects.ResolveID).ResolverString(DBS)
            Else
                ParentIDResolver = ParentID
                ' A numeric parent of 0 means top level, so only the self pair is inserted.
                If IsNumeric(ParentID) AndAlso CLng(ParentID) = 0 Then ParentIDResolver = ""
            End If
            If ParentIDResolver <> "" Then
                SBSQL = "INSERT INTO tbw2ExpandedStructures (ExpandedStructure_Parent_Item_ID, ExpandedStructure_Child_Item_ID)  SELECT ExpandedStructure_Parent_Item_ID, " & IDResolver & " FROM tbw2ExpandedStructures WHERE ExpandedStructure_Child_Item_ID=" & ParentIDResolver
                DBS.AddSQL(SBSQL)
            End If
        End Sub

        ''' <summary>
        ''' Deletes every pair whose child lies in ID's subtree, that is, every child that has ID as
        ''' an ancestor, ID itself included through its self pair; this also drops the links from
        ''' the subtree to ancestors above ID.
        ''' </summary>
        Public Shared Sub RemoveExpandedHierarchy(ByVal DBS As DBScript, ID As Long)
            Dim SBSQL = "DELETE FROM tbw2ExpandedStructures WHERE ExpandedStructure_Child_Item_ID IN (SELECT ExpandedStructure_Child_Item_ID FROM tbw2ExpandedStructures WHERE ExpandedStructure_Parent_Item_ID=" & ID & ") "
            DBS.AddSQL(SBSQL)
        End Sub

        ''' <summary>
        ''' Detaches ID's subtree from ID's former ancestors by deleting pairs whose child is in the
        ''' subtree and whose parent is a proper ancestor of ID; the pairs inside the subtree stay.
        ''' Example: chain 1, 5, 9 with ID 5 deletes (1, 5) and (1, 9) and keeps (5, 5), (5, 9) and
        ''' (9, 9).
        ''' </summary>
        Public Shared Sub RemoveExpandedHierarchyParents(ByVal DBS As DBScript, ID As Long)
            Dim SBSQL As String = "DELETE FROM tbw2ExpandedStructures WHERE ExpandedStructure_Child_Item_ID IN (SELECT ExpandedStructure_Child_Item_ID FROM tbw2ExpandedStructures WHERE ExpandedStructure_Parent_Item_ID=" & ID & ") AND  ExpandedStructure_Parent_Item_ID IN (SELECT ExpandedStructure_Parent_Item_ID FROM tbw2ExpandedStructures WHERE ExpandedStructure_Child_Item_ID=" & ID & " AND ExpandedStructure_Parent_Item_ID<>" & ID & ")"
            DBS.AddSQL(SBSQL)
        End Sub

        ''' <summary>
        ''' Removal is queued first because, run after the insert, it would also delete the new
        ''' ancestor pairs. The insert cross-joins every ancestor of ParentID, ParentID itself
        ''' included, with every member of ID's subtree. Example: new parent 3 stored with (2, 3)
        ''' and (3, 3), and subtree {5, 9}, adds (2, 5), (2, 9), (3, 5) and (3, 9); ParentID 0 only
        ''' detaches.
        ''' </summary>
        Public Shared Sub ChangeExpandedHierarchyParents(ByVal DBS As DBScript, ParentID As Long, ID As Long)
            RemoveExpandedHierarchyParents(DBS, ID)
            If ParentID <> 0 Then
                Dim SBSQL = "INSERT INTO tbw2ExpandedStructures (ExpandedStructure_Parent_Item_ID, ExpandedStructure_Child_Item_ID)  SELECT p.ExpandedStructure_Parent_Item_ID, c.ExpandedStructure_Child_Item_ID  FROM tbw2ExpandedStructures as c, tbw2ExpandedStructures as p WHERE p.ExpandedStructure_Child_Item_ID=" & ParentID & " AND c.ExpandedStructure_Parent_Item_ID=" & ID
                DBS.AddSQL(SBSQL)
            End If
        End Sub

        ''' <summary>
        ''' Returns True when BOGUID, or any of its members if it is a group, matches an entry of
        ''' the group whose GUID is fixed below; an entry that is itself a group is compared through
        ''' its members. Matching uses "=" and so ignores case under Option Compare Text.
        ''' </summary>
        Public Shared Function HasExpandedHierarchy(Portal As Portal, BOGUID As String) As Boolean
            Dim bolist() As String = {BOGUID}
            If Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(BOGUID) Then
                bolist = Split(Portal.ConfigurationInfo.BusinessObjectGroupInfos(BOGUID).MembersGUID, ",", , CompareMethod.Text)
            End If
            Dim exceptions() As String = Split(Portal.ConfigurationInfo.BusinessObjectGroupInfos("71462895-d36e-4d32-b3e5-ea697e0e8d99").MembersGUID, ",", , CompareMethod.Text)
            For ie As Integer = 0 To exceptions.GetUpperBound(0)
                If Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(exceptions(ie)) Then
                    Dim exbolist() As String = Split(Portal.ConfigurationInfo.BusinessObjectGroupInfos(exceptions(ie)).MembersGUID, ",", , CompareMethod.Text)
                    For i As Integer = 0 To exbolist.GetUpperBound(0)
                        For j As Integer = 0 To bolist.GetUpperBound(0)
                            If exbolist(i) = bolist(j) Then
                                Return True
                            End If
                        Next
                    Next
                Else
                    For j As Integer = 0 To bolist.GetUpperBound(0)
                        If exceptions(ie) = bolist(j) Then
                            Return True
                        End If
                    Next
                End If
            Next
            Return False
        End Function
    End Class
End Namespace
