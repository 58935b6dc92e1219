' Handles row selection for a tree-shaped grid: it turns clicks, modifier keys and ID lists into
' selected flags on m_Table, maps table rows to nodes in m_RowNodes, and hands selected IDs to
' callers. BeforeSelectCurrentRow and AfterSelectCurrentRow bracket a change of current row. They
' share the anchor node in m_MultiSelectShiftNodeIndex and the m_MultiSelectDidShift flag, so a
' previous shift range can be undone before a new one is drawn. The SetSelection overloads set a
' flag that makes the current-row-changed handler skip its toolbar refresh, then refresh once at
' the end. RememberSelectedIDs, CleanUpRememberedIDs, SelectRememberedIDs, RememberNextID and
' SelectNextID record IDs and later find the rows that still carry them to restore selection or
' the current row. The default-value functions read browse markers and property defaults from
' m_DefaultValues.
Imports Microsoft.VisualBasic
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Data
Imports System.Globalization
Imports System.Drawing
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls.Grid
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools

Namespace Controls
Partial Public Class TreeGrid
    Inherits OblaTec.BW2Browser.Forms.Control
    Implements OblaTec.BW2Browser.Forms.IScrollable
    Implements OblaTec.BW2Browser.Controls.IFilterable
    Implements OblaTec.BW2Browser.Infos.IUpdatableGridInfo

#Region " Variables "

#End Region

#Region " Select Functions "
    ''' <summary>
    ''' Runs before the current row changes. Without Ctrl it clears the whole selection, except when
    ''' a right-click lands on a row that is already selected, so that row's multi-selection
    ''' survives. With Ctrl+Shift after an earlier shift range, it deselects that old range so
    ''' AfterSelectCurrentRow can draw the new one.
    ''' </summary>
    Private Sub BeforeSelectCurrentRow(ByVal sPressed As Boolean, ByVal cPressed As Boolean, ByVal NewIndex As Integer, ByVal RightClick As Boolean)
        If Not cPressed Then
            If Not RightClick OrElse Not m_Table.Rows.Selected(NewIndex) Then
                m_Table.Rows.ClearSelection()
            End If
        ElseIf sPressed AndAlso m_MultiSelectDidShift Then
            ' When the current node is the anchor itself, only the current row is deselected (the
            ' Else branch).
            If m_CurrentNodeIndex <> m_MultiSelectShiftNodeIndex Then
                ' True means the current node lies after the anchor, so the walk goes backwards
                ' with PrevHierarchal; otherwise it goes forwards. The walk stops at the anchor,
                ' which is left untouched, or at node 0.
                If RowNodeCompare(m_CurrentNodeIndex, m_MultiSelectShiftNodeIndex) Then
                    Dim CurrentIndex As Integer = m_CurrentNodeIndex
                    While CurrentIndex > 0 AndAlso CurrentIndex <> m_MultiSelectShiftNodeIndex
                        ' Nodes with a negative DataLink have no table row and are skipped, as are
                        ' rows that IsRowSelectable rejects.
                        If m_RowNodes(CurrentIndex).DataLink > -1 AndAlso IsRowSelectable(m_RowNodes(CurrentIndex).DataLink) Then
                            m_Table.Rows.Selected(m_RowNodes(CurrentIndex).DataLink) = False
                        End If
                        CurrentIndex = m_RowNodes(CurrentIndex).PrevHierarchal(False)
                    End While
                Else
                    Dim CurrentIndex As Integer = m_CurrentNodeIndex
                    While CurrentIndex > 0 AndAlso CurrentIndex <> m_MultiSelectShiftNodeIndex
                        If m_RowNodes(CurrentIndex).DataLink > -1 AndAlso IsRowSelectable(m_RowNodes(CurrentIndex).DataLink) Then
                            m_Table.Rows.Selected(m_RowNodes(CurrentIndex).DataLink) = False
                        End If
                        CurrentIndex = m_RowNodes(CurrentIndex).NextHierarchal(False)
                    End While
                End If
            Else
                m_Table.Rows.Selected(m_Table.CurrentRowIndex) = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Applies the selection for the new current row and does nothing when there is no valid
    ''' current row.
    ''' </summary>
    Private Sub AfterSelectCurrentRow(ByVal ShiftPressed As Boolean, ByVal ControlPressed As Boolean, ByVal RightClick As Boolean)
        If m_Table.CurrentRowIndex >= 0 AndAlso m_Table.CurrentRowIndex < m_Table.RowCount Then
            ' With Shift and an anchor, it selects every selectable row between the current node
            ' and the anchor. It then sets m_MultiSelectDidShift so that a later Ctrl+Shift click
            ' first undoes this range in BeforeSelectCurrentRow.
            If ShiftPressed AndAlso m_MultiSelectShiftNodeIndex > -1 Then ' Select All rows from Current to Shift-Node Index
                If m_CurrentNodeIndex <> m_MultiSelectShiftNodeIndex Then
                    If RowNodeCompare(m_CurrentNodeIndex, m_MultiSelectShiftNodeIndex) Then
                        Dim CurrentIndex As Integer = m_CurrentNodeIndex
                        ' The walk is the same as in BeforeSelectCurrentRow, but it sets the flags
                        ' instead of clearing them.
                        While CurrentIndex > 0 AndAlso CurrentIndex <> m_MultiSelectShiftNodeIndex
                            If m_RowNodes(CurrentIndex).DataLink > -1 AndAlso IsRowSelectable(m_RowNodes(CurrentIndex).DataLink) Then
                                m_Table.Rows.Selected(m_RowNodes(CurrentIndex).DataLink) = True
                            End If
                            CurrentIndex = m_RowNodes(CurrentIndex).PrevHierarchal(False)
                        End While
                    Else
                        Dim CurrentIndex As Integer = m_CurrentNodeIndex
                        While CurrentIndex > 0 AndAlso CurrentIndex <> m_MultiSelectShiftNodeIndex
                            If m_RowNodes(CurrentIndex).DataLink > -1 AndAlso IsRowSelectable(m_RowNodes(CurrentIndex).DataLink) Then
                                m_Table.Rows.Selected(m_RowNodes(CurrentIndex).DataLink) = True
                            End If
                            CurrentIndex = m_RowNodes(CurrentIndex).NextHierarchal(False)
                        End While
                    End If
                    ' The walk stops before the anchor, so the anchor's row is selected here.
                    ' Unlike the rows in the range, it is not checked with IsRowSelectable.
                    If m_RowNodes(m_MultiSelectShiftNodeIndex).DataLink > -1 Then
                        m_Table.Rows.Selected(m_RowNodes(m_MultiSelectShiftNodeIndex).DataLink) = True
                    End If
                Else
                    m_Table.Rows.Selected(m_Table.CurrentRowIndex) = True
                End If
                m_MultiSelectDidShift = True
            Else ' Select Current Row
                ' Without Shift, or with Shift but no anchor yet, the current node becomes the new
                ' anchor for a later shift range.
                m_MultiSelectShiftNodeIndex = m_CurrentNodeIndex
                m_MultiSelectDidShift = False
                If ControlPressed Then
                    ' With Ctrl, the selection changes only for the KeyPressed values None, Space
                    ' and Other; any other value leaves the current row's flag as it is. A
                    ' right-click always selects the row instead of toggling it.
                    Select Case m_KeyPressed
                        Case KeyPressed.None, KeyPressed.Space, KeyPressed.Other ' Toggle or Set Selection
                            If RightClick Then
                                m_Table.Rows.Selected(m_Table.CurrentRowIndex) = True
                            Else
                                m_Table.Rows.Selected(m_Table.CurrentRowIndex) = Not m_Table.Rows.Selected(m_Table.CurrentRowIndex)
                            End If
                    End Select
                Else ' Select the Current Row
                    m_Table.Rows.Selected(m_Table.CurrentRowIndex) = True
                End If
            End If
            ' Enabling SeriesMutation depends on the selection, so it is rechecked after every
            ' change.
            If m_TB_Standard.Exists("SeriesMutation") Then m_TB_Standard.Item("SeriesMutation").Enabled = IsMenuItemEnabled("SeriesMutation")
        End If
    End Sub
    ''' <summary>
    ''' Replaces the selection with the rows whose ColumnName value matches an entry of Values;
    ''' values with no row are skipped. If CurrentRow is Nothing, the first matched row becomes
    ''' current; otherwise the row whose value equals CurrentRow does. For example, with Values {5,
    ''' 7, 9}, no row for 7 and CurrentRow Nothing, the rows for 5 and 9 are selected and the row
    ''' for 5 becomes current. If the column does not exist, the selection is left unchanged.
    ''' </summary>
    Public Sub SetSelection(ByVal Values() As Object, ByVal ColumnName As String, Optional ByVal CurrentRow As Object = Nothing)
        ' The flag stops m_Table_CurrentRowIndexChanged from refreshing the toolbar on each
        ' CurrentRowIndex assignment. The refresh is done once below, and Finally resets the flag
        ' even if an exception is thrown.
        m_DontRaiseQueryMenuItemEventOnCurrentIndexChanged = True
        Try
            If m_Table.Columns.Exists(ColumnName) Then
                m_Table.Rows.ClearSelection()
                Dim FirstRow As Boolean = True
                ' An empty array has an upper bound of -1, so the loop is skipped and the call
                ' simply clears the selection.
                For i As Integer = 0 To Values.GetUpperBound(0)
                    Dim Value As Object = Values(i)
                    Dim RowIndex As Integer = m_Table.GetRowIndex(Value, ColumnName)
                    If RowIndex >= 0 AndAlso RowIndex < m_Table.RowCount Then
                        m_Table.Rows.Selected(RowIndex) = True
                        If CurrentRow Is Nothing Then
                            If FirstRow Then
                                FirstRow = False
                                m_Table.CurrentRowIndex = RowIndex
                            End If
                        ElseIf Object.Equals(Value, CurrentRow) Then
                            m_Table.CurrentRowIndex = RowIndex
                        End If
                    End If
                Next
                RefreshSelectionMenuItemEnabled()
                Me.Refresh()
            End If
        Finally
            m_DontRaiseQueryMenuItemEventOnCurrentIndexChanged = False
        End Try
    End Sub
    ''' <summary>
    ''' Does the same as the overload above, matching on IDColumn. The row of the first ID found
    ''' becomes current.
    ''' </summary>
    Public Sub SetSelection(ByVal IDs() As Long)
        m_DontRaiseQueryMenuItemEventOnCurrentIndexChanged = True
        Try
            If m_Table.Columns.Exists(IDColumn) Then
                m_Table.Rows.ClearSelection()
                Dim NotInitialized As Boolean = True
                For i As Integer = 0 To IDs.GetUpperBound(0)
                    Dim RowIndex As Integer = m_Table.GetRowIndex(IDs(i), IDColumn)
                    If RowIndex >= 0 AndAlso RowIndex < m_Table.RowCount Then
                        m_Table.Rows.Selected(RowIndex) = True
                        If NotInitialized Then
                            NotInitialized = False
                            m_Table.CurrentRowIndex = RowIndex
                        End If
                    End If
                Next
                RefreshSelectionMenuItemEnabled()
                Me.Refresh()
            End If
        Finally
            m_DontRaiseQueryMenuItemEventOnCurrentIndexChanged = False
        End Try
    End Sub
    ''' <summary>
    ''' The current row index is saved and written back, so clearing the selection does not move the
    ''' current row.
    ''' </summary>
    Public Sub ResetMultiSelection()
        Dim CurrentRowIndex As Integer = m_Table.CurrentRowIndex
        m_Table.Rows.ClearSelection()
        m_Table.CurrentRowIndex = CurrentRowIndex
        Me.Refresh()
    End Sub
    ''' <summary>
    ''' Brings SelectedItemID in line with the ID of the given row. A row index out of range sets it
    ''' to 0. "SelectRow" is raised only when the ID changed (or when the item-ID column is missing,
    ''' since ItemHasChanged starts True). "SelectionChanged" is always raised, carrying
    ''' ClickedByUser, the header's column name and FollowsSelectRowEvent when a SelectRow event
    ''' came first. m_Active is held False throughout and restored in Finally.
    ''' </summary>
    Private Sub SelectItem(ByVal RowIndex As Integer)
        If Not m_Table Is Nothing Then
            Try
                m_Active = False
                Dim ItemHasChanged As Boolean = True
                Dim ItemIDColumn As String = Me.GetSelectedItemIDColumn
                If m_Table.Columns.Exists(ItemIDColumn) Then
                    If RowIndex < 0 OrElse RowIndex >= m_Table.RowCount Then
                        ItemHasChanged = (SelectedItemID <> 0)
                        SetSelectedItemID(0)
                    Else
                        Dim NewSelectedItemID As Long = CLng(m_Table.GetValue(RowIndex, ItemIDColumn))
                        ItemHasChanged = (SelectedItemID <> NewSelectedItemID)
                        SetSelectedItemID(NewSelectedItemID)
                    End If
                End If
                If ItemHasChanged Then Container.RaiseControlEvent(Me, New Forms.ControlEventArg("SelectRow", Nothing))
                ' Exceptions from the selection-changed handlers are swallowed here; an exception
                ' from the SelectRow event is not caught.
                Try
                    RaiseSelectionChangedEvent()
                    Dim EvArg As New ControlEventArg("SelectionChanged", Nothing)
                    EvArg("ClickedByUser") = m_SelectRowEnabled
                    If Not m_CellHeader Is Nothing Then EvArg("ColumnName") = m_CellHeader.FieldName
                    If ItemHasChanged Then EvArg("FollowsSelectRowEvent") = True
                    Container.RaiseControlEvent(Me, EvArg)
                Catch
                End Try
            Finally
                m_Active = True
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Uses m_SelectedItemIDColumn when it is set and falls back to m_IDColumn.
    ''' </summary>
    Private Function GetSelectedItemIDColumn() As String
        If m_SelectedItemIDColumn <> "" Then
            Return m_SelectedItemIDColumn
        Else
            Return m_IDColumn
        End If
    End Function
    ''' <summary>
    ''' Only while m_LastCanReceiveFocus is set, it moves the current row to the row that carries
    ''' the new ID. When the ID has no row or the column is missing, the ID is reset to 0.
    ''' </summary>
    Protected Overrides Sub OnSelectedItemIDChanged(ByVal NewValue As Long)
        If m_LastCanReceiveFocus Then
            Dim ItemIDColumn As String = Me.GetSelectedItemIDColumn
            If m_Table.Columns.Exists(ItemIDColumn) Then
                Dim RowIndex As Integer = m_Table.GetRowIndex(NewValue, ItemIDColumn)
                If RowIndex < 0 OrElse RowIndex >= m_Table.RowCount Then
                    SetSelectedItemID(0)
                Else
                    SelectCurrentRow(RowIndex, False, False, False, True)
                End If
            Else
                SetSelectedItemID(0)
            End If
        End If
    End Sub
    Public Sub SetLastSelectedItemID(ByVal ID As Long)
        m_LastSelectedItemID = ID
    End Sub
    Public Function GetSelectedIDs() As Long()
        Return GetSelectedIDs(Nothing)
    End Function
    ''' <summary>
    ''' Returns the ID of every row that is both selected and selectable, in table order, except
    ''' that a row whose ID equals SelectedItemID is moved to the front. For example, with selected
    ''' IDs 3, 5, 8 and SelectedItemID 5, the result is {5, 3, 8}. BOIDs come from m_BOIDColumn in
    ''' the same order; if none were collected they are requested from the portal. Without an ID
    ''' column, both arrays are empty.
    ''' </summary>
    Public Function GetSelectedIDs(ByRef SelectedBOIDs() As Long) As Long()
        If m_IDColumn <> "" AndAlso m_Table.Columns.Exists(m_IDColumn) Then
            Dim IDs As New ArrayList
            Dim BOIDs As New ArrayList
            Dim UseBOIDs As Boolean = (m_BOIDColumn <> "" AndAlso m_Table.Columns.Exists(m_BOIDColumn))
            For RowIndex As Integer = 0 To m_Table.RowCount - 1
                If m_Table.Rows.Selected(RowIndex) AndAlso IsRowSelectable(RowIndex) Then
                    Dim ID As Long = CLng(m_Table.GetValue(RowIndex, m_IDColumn))
                    If SelectedItemID = ID Then
                        IDs.Insert(0, ID)
                        If UseBOIDs Then
                            Dim BOID As Long = CLng(m_Table.GetValue(RowIndex, m_BOIDColumn))
                            BOIDs.Insert(0, BOID)
                        End If
                    Else
                        IDs.Add(ID)
                        If UseBOIDs Then
                            Dim BOID As Long = CLng(m_Table.GetValue(RowIndex, m_BOIDColumn))
                            BOIDs.Add(BOID)
                        End If
                    End If
                End If
            Next
            ' When IDs.Count is 0 this declares an upper bound of -1, which gives an empty array.
            Dim ReturnedIDs(IDs.Count - 1) As Long
            IDs.CopyTo(ReturnedIDs)

            Dim ReturnedBOIDs(-1) As Long
            If BOIDs.Count > 0 Then
                ReDim ReturnedBOIDs(BOIDs.Count - 1)
                BOIDs.CopyTo(ReturnedBOIDs)
            Else
                ' If the portal call fails, SelectedBOIDs stays an empty array.
                Try
                    ReturnedBOIDs = m_Portal.GetItemsBOIDs(ReturnedIDs)
                Catch
                End Try
            End If
            SelectedBOIDs = ReturnedBOIDs

            Return ReturnedIDs
        Else
            Dim ReturnedIDs(-1) As Long
            Dim ReturnedBOIDs(-1) As Long
            SelectedBOIDs = ReturnedBOIDs
            Return ReturnedIDs
        End If
    End Function
    ''' <summary>
    ''' Returns selected ItemUniqueId objects for each selected row
    ''' </summary>
    Public Function GetSelectedUniqueIds() As Nortavex.ObjectModel.ItemUniqueId()
        ' Pairs each ID with the BOID at the same position. The lambda runs only at ToArray, after
        ' GetSelectedIDs has filled boids through its ByRef parameter.
        Dim boids() As Long = Nothing
        Return GetSelectedIDs(boids).
            Select(Function(s, i) New Nortavex.ObjectModel.ItemUniqueId(s, boids(i))).ToArray
    End Function

    ''' <summary>
    ''' Gets the BaseCampObjects of the selected UniqueIds; calls Action method provided to change them; saves and closes them
    ''' </summary>
    ''' <param name="action">Method to call on each BaseCampObject to perform an update.</param>
    Public Sub UpdateSelectedItems(ByVal action As Action(Of BusinessItem))
        ' Each item is opened, changed by action and saved. The inner Finally closes the item if
        ' action or the save throws; such an exception ends the loop, and the outer Finally still
        ' ends the hourglass.
        Application.Hourglass()
        Try
            For Each target In GetSelectedUniqueIds()
                Dim bo = Application.Portal.OpenItem(target.Id, target.Boid)
                Try
                    action(bo)
                    bo.SaveAndClose()
                Finally
                    BusinessItem.CloseItemIfOpen(bo)
                End Try
            Next
        Finally
            Application.EndHourglass()
        End Try
    End Sub

    ''' <summary>
    ''' Orders two nodes in the tree and returns True when Index1 comes after Index2. When one
    ''' node's IsAncestor reports the other node's key, the answer is decided at once. Otherwise
    ''' both nodes are lifted to sibling level and their positions under the common parent are
    ''' compared.
    ''' </summary>
    Private Function RowNodeCompare(ByVal Index1 As Integer, ByVal Index2 As Integer) As Boolean
        If m_RowNodes(Index1).IsAncestor(m_RowNodes(Index2).Key) Then
            Return True
        ElseIf m_RowNodes(Index2).IsAncestor(m_RowNodes(Index1).Key) Then
            Return False
        End If
        ' Lifts Index1 until its parent is an ancestor of Index2, or until its parent is the root
        ' (empty key).
        While Index1 > 0 AndAlso m_RowNodes(m_RowNodes(Index1).ParentIndex).Key <> ""
            If m_RowNodes(Index2).IsAncestor(m_RowNodes(m_RowNodes(Index1).ParentIndex).Key) Then Exit While
            Index1 = m_RowNodes(Index1).ParentIndex
        End While
        ' Lifts Index2 until it shares a parent with the lifted Index1.
        While Index2 > 0 AndAlso m_RowNodes(Index2).ParentIndex <> m_RowNodes(Index1).ParentIndex
            Index2 = m_RowNodes(Index2).ParentIndex
        End While
        ' For example, if the lifted nodes are siblings at positions 4 and 2, the result is True,
        ' so Index1 is later.
        Return (m_RowNodes(Index1).ParentChildIndex > m_RowNodes(Index2).ParentChildIndex)
    End Function
    ''' <summary>
    ''' m_CurrentNodeIndex is recalculated on every change; only the toolbar refresh is skipped
    ''' while a SetSelection call is running.
    ''' </summary>
    Private Sub m_Table_CurrentRowIndexChanged(ByVal NewIndex As Integer, ByVal OldIndex As Integer) Handles m_Table.CurrentRowIndexChanged
        SetCurrentNodeIndex()
        If Not m_DontRaiseQueryMenuItemEventOnCurrentIndexChanged Then
            RefreshSelectionMenuItemEnabled()
        End If
    End Sub
    ''' <summary>
    ''' NewItem is always re-evaluated. The buttons that act on a row are re-evaluated only when
    ''' there is a current row and are disabled otherwise. After that it updates indent/outdent, the
    ''' record count and the menu query, and repaints the toolbar.
    ''' </summary>
    Private Sub RefreshSelectionMenuItemEnabled()
        If m_TB_Standard.Exists("NewItem") Then m_TB_Standard.Item("NewItem").Enabled = IsMenuItemEnabled("NewItem")
        If m_Table.CurrentRowIndex >= 0 Then
            If m_TB_Standard.Exists("OpenItem") Then m_TB_Standard.Item("OpenItem").Enabled = IsMenuItemEnabled("OpenItem")
            If m_TB_Standard.Exists("DeleteItem") Then m_TB_Standard.Item("DeleteItem").Enabled = IsMenuItemEnabled("DeleteItem")
            If m_TB_Standard.Exists("Remove") Then m_TB_Standard.Item("Remove").Enabled = IsMenuItemEnabled("Remove")
            If m_TB_Standard.Exists("SeriesMutation") Then m_TB_Standard.Item("SeriesMutation").Enabled = IsMenuItemEnabled("SeriesMutation")
        Else
            If m_TB_Standard.Exists("OpenItem") Then m_TB_Standard.Item("OpenItem").Enabled = False
            If m_TB_Standard.Exists("DeleteItem") Then m_TB_Standard.Item("DeleteItem").Enabled = False
            If m_TB_Standard.Exists("Remove") Then m_TB_Standard.Item("Remove").Enabled = False
            If m_TB_Standard.Exists("SeriesMutation") Then m_TB_Standard.Item("SeriesMutation").Enabled = False
        End If
        SetIndentOutdentEnabled()
        UpdateRecordCount()
        RaiseQueryMenuItemEnabled()
        m_TB_Standard.InvalidateDisplay()
    End Sub
    ''' <summary>
    ''' Drops remembered IDs that no longer match a row. They are first collected in DeleteID and
    ''' removed after the enumeration ends, because the collection is being enumerated.
    ''' </summary>
    Private Sub CleanUpRememberedIDs()
        If m_RememberedSelectedIDs.Count > 0 AndAlso m_Table.Columns.Exists(IDColumn) Then
            Dim DeleteID As New ArrayList
            Dim iEnum As IEnumerator = m_RememberedSelectedIDs.Keys.GetEnumerator
            While iEnum.MoveNext
                ' RememberSelectedIDs stores each ID as both key and value, so reading the value
                ' gives the ID.
                Dim ID As Long = CType(m_RememberedSelectedIDs.Item(iEnum.Current), Long)
                Dim RowIndex As Integer = m_Table.GetRowIndex(ID, IDColumn)
                If RowIndex < 0 OrElse RowIndex >= m_Table.RowCount Then DeleteID.Add(ID)
            End While
            For i As Integer = 0 To DeleteID.Count - 1
                m_RememberedSelectedIDs.Remove(CType(DeleteID.Item(i), Long))
            Next
        End If
    End Sub
    ''' <summary>
    ''' Adds the rows of the remembered IDs to the current selection without clearing it first; IDs
    ''' with no row are ignored. The selection-changed event is raised only when something was
    ''' remembered.
    ''' </summary>
    Private Sub SelectRememberedIDs()
        If m_RememberedSelectedIDs.Count > 0 AndAlso m_Table.Columns.Exists(IDColumn) Then
            Dim iEnum As IEnumerator = m_RememberedSelectedIDs.Keys.GetEnumerator
            While iEnum.MoveNext
                Dim ID As Object = m_RememberedSelectedIDs.Item(iEnum.Current)
                Dim RowIndex As Integer = m_Table.GetRowIndex(ID, IDColumn)
                If RowIndex >= 0 AndAlso RowIndex < m_Table.RowCount Then m_Table.Rows.Selected(RowIndex) = True
            End While
            RaiseSelectionChangedEvent()
        End If
    End Sub
    ''' <summary>
    ''' Replaces the remembered set with the IDs of all selected rows, whether selectable or not.
    ''' Because the ID is used as the key, duplicate IDs are stored once.
    ''' </summary>
    Private Sub RememberSelectedIDs()
        m_RememberedSelectedIDs.Clear()
        If m_Table.Columns.Exists(IDColumn) Then
            For RowIndex As Integer = 0 To m_Table.RowCount - 1
                If m_Table.Rows.Selected(RowIndex) Then
                    Dim ID As Long = CLng(m_Table.GetValue(RowIndex, IDColumn))
                    m_RememberedSelectedIDs.Item(ID) = ID
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Returns the row of the first remembered ID, in enumeration order, that still exists, or -1.
    ''' SelectNextID gives this row priority over m_NextID.
    ''' </summary>
    Private Function GetNotPerformedRowIndex() As Integer
        If m_RememberedSelectedIDs.Count <= 0 Then
            Return -1
        ElseIf Not m_Table.Columns.Exists(IDColumn) Then
            Return -1
        Else
            Dim iEnum As IEnumerator = m_RememberedSelectedIDs.Keys.GetEnumerator
            While iEnum.MoveNext
                Dim ID As Long = CType(m_RememberedSelectedIDs.Item(iEnum.Current), Long)
                Dim RowIndex As Integer = m_Table.GetRowIndex(ID, IDColumn)
                If RowIndex >= 0 AndAlso RowIndex < m_Table.RowCount Then Return RowIndex
            End While
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Sets m_NextID to the ID of the row after RowIndex in node order, moving past rows that are
    ''' selected, so SelectNextID can move there later. -1 means there is no following row; 0, set
    ''' when an exception occurs, makes SelectNextID leave the current row as it is.
    ''' </summary>
    Private Sub RememberNextID(ByVal RowIndex As Integer)
        m_NextID = -1
        Dim RootNode As Grid.TGNodes.Node = m_RowNodes.Item(0)
        If RootNode.ChildCount > 0 AndAlso RowIndex >= 0 AndAlso RowIndex < m_Table.RowCount Then
            Try
                Do
                    Dim SaveRowIndex As Integer = GetRowNoAndSetCurrentNodeIndex(RowIndex)
                    Dim NodeIndex As Integer = m_CurrentNodeIndex
                    ' With group headers, the next data node is found through GetNextNodeIndex;
                    ' without them, data nodes follow one another, so adding 1 is enough.
                    If m_RowGCHeaders.Count > 0 Then
                        If NodeIndex < 0 Then
                            NodeIndex = GetNextNodeIndex(RootNode.Children(0), True, 0)
                        Else
                            NodeIndex = GetNextNodeIndex(m_RowNodes(NodeIndex).NextHierarchal(False), False, 0)
                        End If
                    Else
                        NodeIndex += 1
                    End If
                    If NodeIndex > 0 Then
                        ' An index past the end of the node list means the last row was passed, so
                        ' there is no next row.
                        If NodeIndex >= m_RowNodes.Count Then
                            RowIndex = -1
                        Else
                            RowIndex = m_RowNodes.Item(NodeIndex).DataLink
                        End If
                    End If
                    If RowIndex = -1 Then
                        m_NextID = -1
                    Else
                        m_NextID = CLng(m_Table.GetValue(RowIndex, m_IDColumn))
                    End If
                    ' If the candidate row is selected and SaveRowIndex equals RowCount, the
                    ' search gives up and m_NextID becomes -1.
                    If RowIndex >= 0 AndAlso RowIndex < m_Table.RowCount AndAlso m_Table.Rows.Selected(RowIndex) AndAlso SaveRowIndex = m_Table.RowCount Then m_NextID = -1
                    If RowIndex = m_CurrentNodeIndex Then Return
                Loop While m_NextID <> -1 AndAlso (RowIndex = -1 OrElse m_Table.Rows.Selected(RowIndex))
            Catch ex As Exception
                m_NextID = 0
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Picks the new current row in this order: a remembered ID that still exists, then no current
    ''' row when m_NextID is -1 or there is no ID column, then the row of m_NextID. When m_NextID is
    ''' 0, the current row is not changed. m_NextID is always reset to 0, so a value from
    ''' RememberNextID is used only once.
    ''' </summary>
    Private Sub SelectNextID()
        Dim NotPerformedRowIndex As Integer = GetNotPerformedRowIndex()
        If NotPerformedRowIndex <> -1 Then
            m_Table.CurrentRowIndex = NotPerformedRowIndex
        ElseIf m_NextID = -1 OrElse IDColumn = "" Then
            m_Table.CurrentRowIndex = -1
        ElseIf m_NextID <> 0 AndAlso m_Table.Columns.Exists(IDColumn) Then
            m_Table.CurrentRowIndex = m_Table.GetRowIndex(m_NextID, IDColumn)
        End If
        m_NextID = 0
    End Sub
    ''' <summary>
    ''' Finds the node of the current row by walking the tree in order from the root's first child,
    ''' comparing each DataLink. The result is -1 when the tree is empty, there is no current row,
    ''' or no node links to it.
    ''' </summary>
    Private Sub SetCurrentNodeIndex()
        If m_RowNodes.Item(0).ChildCount = 0 Then
            m_CurrentNodeIndex = -1
        ElseIf m_Table.CurrentRowIndex < 0 OrElse m_Table.CurrentRowIndex >= m_Table.RowCount Then
            m_CurrentNodeIndex = -1
        Else
            Dim NodeIndex As Integer = m_RowNodes.Item(0).Children(0)
            While NodeIndex > 0 AndAlso m_RowNodes.Item(NodeIndex).DataLink <> m_Table.CurrentRowIndex
                NodeIndex = m_RowNodes.Item(NodeIndex).NextHierarchal(False)
            End While
            If NodeIndex <= 0 Then
                m_CurrentNodeIndex = -1
            Else
                m_CurrentNodeIndex = NodeIndex
            End If
            ExpandCurrentRowParent()
        End If
    End Sub
    Public Function SelectionVisible() As Boolean
        Return IsRowVisible(m_Table.CurrentRowIndex)
    End Function
    ''' <summary>
    ''' Returns False whenever MultiSelect is off, whatever the row flags say. Counting stops at the
    ''' second selected row.
    ''' </summary>
    Public Function AreMultipleRowsSelected() As Boolean
        If Not MultiSelect Then
            Return False
        Else
            Dim SelectedCount As Integer = 0
            For RowIndex As Integer = 0 To m_Table.RowCount - 1
                If m_Table.Rows.Selected(RowIndex) Then
                    SelectedCount += 1
                    If SelectedCount > 1 Then Exit For
                End If
            Next
            Return SelectedCount > 1
        End If
    End Function
    ''' <summary>
    ''' Walks the sibling chain that starts at NodeIndex, going into the first child of any node
    ''' with children. Only leaf nodes check their own row's flag. It returns True on the first
    ''' selected leaf and False otherwise; errors are logged and give False.
    ''' </summary>
    Private Function IsAnyChildSelected(ByVal NodeIndex As Integer) As Boolean
        Dim Selected As Boolean = False
        Try
            While Not Selected AndAlso NodeIndex > 0
                If m_RowNodes.Item(NodeIndex).ChildCount > 0 Then
                    Selected = IsAnyChildSelected(m_RowNodes.Item(NodeIndex).Children(0))
                Else
                    Dim RowIndex As Integer = m_RowNodes.Item(NodeIndex).DataLink
                    If RowIndex >= 0 AndAlso RowIndex < m_Table.RowCount Then Selected = m_Table.Rows.Selected(RowIndex)
                End If
                NodeIndex = m_RowNodes.Item(NodeIndex).GetNextIndex
            End While
            If Selected Then Return True
        Catch Ex As Exception
            m_Portal.Trace.Log(Ex, Me)
            Return False
        End Try
    End Function
    Public ReadOnly Property SelectedItemBOID() As Long
        Get
            Return GetBOID(SelectedItemID)
        End Get
    End Property
#End Region

#Region " DefaultValues "
    ''' <summary>
    ''' Looks up the entry under DefaultValuesKey and returns the first property whose value,
    ''' trimmed and lowercased, equals one of the four browse markers. It records the marker's
    ''' browse type and the property's name and sets Found. The comparison ignores case, so
    ''' "[{Browse}]" matches. Exit For leaves only the property loop, so the first marker per entry
    ''' wins.
    ''' </summary>
    Private Function SetBrowseInfo(ByVal DefaultValues As Hashtable, ByVal DefaultValuesKey As String) As DefaultValueBrowseInfo
        For Each EnumKey As String In DefaultValues.Keys
            If EnumKey = DefaultValuesKey Then
                Dim OV As ObjectDefaultValues = CType(m_DefaultValues.m_Objects.Item(EnumKey), ObjectDefaultValues)
                If Not OV Is Nothing Then
                    For Each Key As String In OV.m_Values.Keys
                        Dim PropertyValue As String = CStr(OV.m_Values.Item(Key)).ToLower(System.Globalization.CultureInfo.InvariantCulture).Trim()
                        Select Case PropertyValue
                            Case "[{browse}]"
                                With SetBrowseInfo
                                    .BrowseType = DefaultValueBrowseType.Browse
                                    .Name = CStr(OV.m_Names.Item(Key))
                                    .Found = True
                                End With
                                Exit For
                            Case "[{browseunique}]"
                                With SetBrowseInfo
                                    .BrowseType = DefaultValueBrowseType.BrowseUnique
                                    .Name = CStr(OV.m_Names.Item(Key))
                                    .Found = True
                                End With
                                Exit For
                            Case "[{browsemultiple}]"
                                With SetBrowseInfo
                                    .BrowseType = DefaultValueBrowseType.BrowseMultiple
                                    .Name = CStr(OV.m_Names.Item(Key))
                                    .Found = True
                                End With
                                Exit For
                            Case "[{browsemultipleunique}]"
                                With SetBrowseInfo
                                    .BrowseType = DefaultValueBrowseType.BrowseMultipleUnique
                                    .Name = CStr(OV.m_Names.Item(Key))
                                    .Found = True
                                End With
                                Exit For
                        End Select
                    Next
                End If
            End If
        Next
    End Function
    ''' <summary>
    ''' The result for the object's GUID replaces the result for the union key when it was found.
    ''' Found is then cleared and set again only if BOInfo has a property with the chosen name. That
    ''' property's validation SQL is joined to any existing restriction with " AND "; for example,
    ''' "A=1" and "B=2" give "A=1 AND B=2". Its BrowseGUID is taken as well.
    ''' </summary>
    Private Function GetBrowseInfo(ByVal BOInfo As BusinessObjectInfo) As DefaultValueBrowseInfo
        Dim DefaultValueBrowseInfo As DefaultValueBrowseInfo = SetBrowseInfo(m_DefaultValues.m_Objects, m_DefaultValues.DefaultValuesUnionKey)
        Dim DefaultValueBrowseInfo2 As DefaultValueBrowseInfo = SetBrowseInfo(m_DefaultValues.m_Objects, BOInfo.GUID)
        If DefaultValueBrowseInfo2.Found Then DefaultValueBrowseInfo = DefaultValueBrowseInfo2
        DefaultValueBrowseInfo.Found = False
        With BOInfo
            For i As Integer = 0 To .PropertyInfos.Count - 1
                Dim PI As PropertyInfo = .PropertyInfos(i)
                If PI.m_Name = DefaultValueBrowseInfo.Name Then
                    DefaultValueBrowseInfo.Found = True
                    If Trim(DefaultValueBrowseInfo.BrowseRestriction) = "" Then
                        DefaultValueBrowseInfo.BrowseRestriction = PI.m_ValidationRuleSQL
                    Else
                        DefaultValueBrowseInfo.BrowseRestriction &= " AND " & PI.m_ValidationRuleSQL
                    End If
                    DefaultValueBrowseInfo.BrowseGUID = PI.m_BrowseGUID
                    Exit For
                End If
            Next
        End With
        Return DefaultValueBrowseInfo
    End Function

    ''' <summary>
    ''' Copies the defaults stored under ObjectValuesKey into Values, creating the list if it is
    ''' Nothing; because Values is ByRef, the caller receives the new list. Only names that exist as
    ''' properties on BItem and have a stored value are copied, and an existing key is overwritten,
    ''' so a later call takes precedence.
    ''' </summary>
    Private Sub AddDefaultValues(ByRef Values As SortedList, ByVal ObjectValuesKey As String, ByVal BItem As BusinessItem)
        If Values Is Nothing Then Values = New SortedList
        Dim OV As ObjectDefaultValues = Nothing
        If m_DefaultValues.m_Objects.ContainsKey(ObjectValuesKey) Then
            OV = CType(m_DefaultValues.m_Objects.Item(ObjectValuesKey), ObjectDefaultValues)
        End If
        If Not OV Is Nothing AndAlso OV.m_Values.Count > 0 Then
            For Each Entry As DictionaryEntry In OV.m_Names
                Dim PropertyCodeName As String = CStr(Entry.Key)
                If BItem.Properties.Exists(PropertyCodeName) Then
                    If OV.m_Values.ContainsKey(PropertyCodeName) Then
                        Dim Value As String = (CStr(OV.m_Values.Item(PropertyCodeName)))
                        If Values.ContainsKey(PropertyCodeName) Then
                            Values.Item(PropertyCodeName) = Value
                        Else
                            Values.Add(PropertyCodeName, Value)
                        End If
                    End If
                End If
            Next
        End If
    End Sub
#End Region

End Class
End Namespace
