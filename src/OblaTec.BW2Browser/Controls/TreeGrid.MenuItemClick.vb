' Dispatches the grid's menu and toolbar clicks, handles the chart menu, and works out whether
' menu items should be enabled. Each click first raises a control event named "MenuItem." plus the
' item key on the container. If a handler sets Handled, the grid's own action is skipped;
' otherwise a Select on the key runs the built-in action, such as moving columns, creating items,
' filtering, navigating, exporting or running object actions. Both click handlers do nothing
' unless m_LastCanReceiveFocus is set. QueryMenuItemControlEvent collects the IDs around the
' current hierarchical node, applies the indent and outdent rules, and lets container handlers
' override the result.
Imports OblaTec.BW2Browser
Imports System.Linq
Imports TooltipComponent.Tooltip.WinToolTip
Imports TooltipComponent.Tooltip.WinToolTip.TooltipObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls.Grid
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Services

Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Threading.Thread


Imports Nortavex.ObjectModel
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports OblaTec.BW2Browser.BusinessObjects.SharedActions

Namespace Global.OblaTec.BW2Browser.Controls
Partial Public Class TreeGrid : Inherits Forms.Control : Implements Forms.IScrollable, Controls.IFilterable, Infos.IUpdatableGridInfo


' These fields and the event are declared in the TreeGrid pieces under Controls/; this repeat
' of them is left out of the build.
#If TREEGRID_FIELDS_REPEATED Then
    ''' <summary>
    ''' Raised with the newly created BusinessItem just before the item is shown, only when NewItem
    ''' returns an item.
    ''' </summary>
    Public Event OnNewItem As OnNewItemEventHandler
    ''' <summary>
    ''' Key of the drop-down entry picked for NewItem. It is stored even when a container handler
    ''' takes over the click, so later code can still see which entry was chosen.
    ''' </summary>
    Friend m_SelectedNewItemGUID As String

    ''' <summary>
    ''' Headers not currently shown as columns; "AddColumn" looks its header up here by GUID.
    ''' </summary>
    Friend m_PoolHeaders As TGHeaders

    Private m_Chart As Chart
    ''' <summary>
    ''' Chooses the branches below: OLAP adds a cube refresh and blocks Excel export, and only
    ''' Hierarchical lets QueryMenuItemControlEvent read node neighbours.
    ''' </summary>
    Friend m_Style As StyleTypes
    ''' <summary>
    ''' Name of the table column holding item IDs. The code tests m_Table.Columns with this name
    ''' before reading it, so a missing column leaves the IDs at 0.
    ''' </summary>
    Private m_IDColumn As String
    Private m_BOIDColumn As String
    Private WithEvents m_Views As Forms.Views
    Private WithEvents m_Table As Tools.Table
    Friend WithEvents m_Portal As Portal
    Friend WithEvents m_ScrollV As ScrollBar
    Private WithEvents m_TB_FilterBar As FilterToolbar

#Region "Focused Row Index"
    ''' <summary>
    ''' Header the menu was opened on. It is the insert target for AddColumn, the header removed by
    ''' RemoveColumn, and the header whose filter FilterData and FilterDataAll use.
    ''' </summary>
    Private m_SelectedHeader As MoveHeaderStruct
    ''' <summary>
    ''' Index into m_RowNodes of the focused node; negative means none, which skips all neighbour
    ''' lookups.
    ''' </summary>
    Private m_CurrentNodeIndex As Integer
    ''' <summary>
    ''' Tree of row nodes. Index 0 is the root, and DataLink maps a node to a table row, with -1 or
    ''' less meaning no row.
    ''' </summary>
    Private m_RowNodes As TGNodes
#End Region
#End If

#Region "Item Focused"
#If TREEGRID_FIELDS_REPEATED Then
    Private m_FilterLocal_Changed As Boolean
    ''' <summary>
    ''' Last search text applied; it is compared trimmed, so a repeated search does not reload.
    ''' </summary>
    Private m_FilterLocal As String
#End If
#If TREEGRID_FIELDS_REPEATED Then
    ''' <summary>
    ''' Gate for both click handlers: while False, menu clicks are ignored entirely.
    ''' </summary>
    Private m_LastCanReceiveFocus As Boolean
#End If

    ''' <summary>
    ''' Entry point for every grid menu item click. The external event comes first, then built-in
    ''' handling chosen by sender.Key.
    ''' </summary>
    Protected Friend Overrides Sub OnMenuItemClickInternal(sender As Tools.MenuItem, Button As MouseButtons)
        Dim DefaultValue As DefaultValueBrowseInfo

        If Not m_LastCanReceiveFocus Then Exit Sub
        ' Only the event name is remapped: a "Remove" click raises "MenuItem.DeleteItem", but the
        ' Select below still sees "Remove" and runs "removenode".
        Dim EventKey As String = sender.Key
        Select Case EventKey
            Case "Remove" : EventKey = "DeleteItem"
        End Select

        Dim DI As New Forms.ControlEventArg("MenuItem." & EventKey, Nothing)
        Container.RaiseControlEvent(Me, DI)
        ' A handled NewItem still records the chosen drop-down entry, so m_SelectedNewItemGUID
        ' matches what the handler acted on.
        If DI.Handled Then
            If (sender.Key = "NewItem" AndAlso TypeOf sender Is Tools.DropDownButtonMenuItem AndAlso CType(sender, Tools.DropDownButtonMenuItem).SelectedItem IsNot Nothing) Then
                m_SelectedNewItemGUID = CType(sender, Tools.DropDownButtonMenuItem).SelectedItem.m_Key
            End If
            Exit Sub
        End If
        ' The part of the key after "AddColumn" (9 characters) is the header GUID. For example,
        ' "AddColumnabc" gives "abc", and that pool header is moved into the columns at
        ' m_SelectedHeader.
        If sender.Key IsNot Nothing AndAlso sender.Key.StartsWith("AddColumn") Then
            Dim tmp As New MoveHeaderStruct With {.Source = HeaderSources.Pool,
                                                  .Header = GetHeaderByGUID(m_PoolHeaders, sender.Key.Substring(9))}
            HeaderToColumns(tmp, m_SelectedHeader)
            Exit Sub
        End If
        Select Case sender.Key
            Case "ShowEditUserSettings" : ShowUserSettingsWizard()
            Case "RestoreLayout" : RestoreLayout()
            ' The new group container visibility is saved to the user defaults right away.
            Case "GroupContainerVisible" : RowGCVisible = Not RowGCVisible : SaveUserDefaults()
            Case "RemoveColumn" : HeaderToPool(m_SelectedHeader, True)
            Case "GridView" : ViewStyle = ViewStyleTypes.Grid
            Case "ChartView" : ViewStyle = ViewStyleTypes.Chart
            ' A drop-down with a selected entry creates that entry's type; a plain button passes
            ' "" to GetBOInfoForNewItem. A drop-down with no selection leaves piti as Nothing.
            Case "NewItem"
                Dim piti As IBrowseable = Nothing
                If (TypeOf sender Is Tools.DropDownButtonMenuItem) Then
                    If CType(sender, Tools.DropDownButtonMenuItem).SelectedItem IsNot Nothing Then
                        m_SelectedNewItemGUID = CType(sender, Tools.DropDownButtonMenuItem).SelectedItem.m_Key
                        piti = GetBOInfoForNewItem(m_SelectedNewItemGUID)
                    End If
                Else
                    piti = GetBOInfoForNewItem("")
                End If
                ' Only a BusinessObjectInfo can supply browse defaults. If Found is set, the user
                ' picks the new item through BrowseForNewItem instead of direct creation.
                If TypeOf piti Is BusinessObjectInfo Then DefaultValue = GetBrowseInfo(CType(piti, BusinessObjectInfo))
                If DefaultValue.Found = True Then
                    Me.BrowseForNewItem(CType(piti, BusinessObjectInfo), DefaultValue)
                Else
                    Dim Item As BusinessItem = NewItem(piti, False)
                    ' OnNewItem fires before Show, so handlers can work on the item before it
                    ' appears.
                    If Item IsNot Nothing Then
                        RaiseEvent OnNewItem(Me, Item)
                        Item.Show()
                    Else
                        If TypeOf sender Is DropDownButtonMenuItem Then
                            Dim sub_mi As MenuItem = CType(sender, DropDownButtonMenuItem).SelectedItem
                            ' When direct creation yields nothing, an entry whose key contains
                            ' "Create:" (case-insensitive) is passed on to the container's data
                            ' provider to handle.
                            If sub_mi IsNot Nothing AndAlso sub_mi.m_Key IsNot Nothing AndAlso sub_mi.m_Key.IndexOf("Create:", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                                Container.ControlDataProvider.OnMenuItemClickInternal(sub_mi, Button)
                            End If
                        End If
                    End If
                End If
            Case "SetColumnSizes"
                ' The selected entry's key is cast to the autosize mode. ToDefault and ToMax
                ' resize and then relayout through OnResize and Refresh; any other value only
                ' marks the button as customized and skips the relayout.
                Dim val As AutosizeOLAPColumns = CType(CType(sender, DropDownButtonMenuItem).SelectedItem.m_Key, AutosizeOLAPColumns)
                Dim refresh_ As Boolean = True
                Select Case val
                    Case AutosizeOLAPColumns.ToDefault : AutosizeToDefaultWidth()
                    Case AutosizeOLAPColumns.ToMax : AutosizeToMaxWidth()
                    Case Else : refresh_ = False : UpdateAutosizeButton(AutosizeOLAPColumns.ToCustomized)
                End Select
                If refresh_ Then
                    OnResize(Position, Size)
                    Me.Refresh()
                End If
            Case "SearchText"
                ' Trimmed input is compared with the trimmed stored filter, so "abc " after "abc"
                ' changes nothing.
                Dim piti As String = CType(sender, Tools.InputMenuItem).Text.Trim
                If piti = m_FilterLocal.Trim Then Exit Sub
                m_FilterLocal_Changed = True
                m_FilterLocal = piti
                ' Without a local filter the data is invalidated and reloaded; with one,
                ' RefreshDataInner refilters.
                If Not UseLocalFilter() Then
                    InvalidateData()
                Else
                    RefreshDataInner(True, True)
                End If
            Case "Refresh", "RefreshSearch"
                ' For OLAP grids the cube is refreshed through the container-resolved service
                ' before the grid reloads its data.
                If m_Style = StyleTypes.OLAP Then Nortavex.ContainerFactory.GetItem(Of Tools.ICubeRefreshService)(Nothing).RefreshCube(m_CubeBI.ID)
                RefreshData()
            Case "GotoFirst"
                Try
                    ' Starts at the root's first child and steps forward in hierarchy order past
                    ' nodes without a table row (DataLink <= -1). Any exception selects -1
                    ' instead; either way the view scrolls to the top.
                    Dim Node As TGNodes.Node = m_RowNodes(m_RowNodes(0).Children(0))
                    While Node.DataLink <= -1 AndAlso Node.Index > 0
                        Node = m_RowNodes(Node.NextHierarchal(False))
                    End While
                    SelectCurrentRow(Node.DataLink, False, False, False, True)
                Catch ex As Exception
                    SelectCurrentRow(-1, False, False, False, True)
                Finally
                    If m_ScrollV.Visible Then
                        m_ScrollV.Value = m_ScrollV.Min
                    End If
                    Me.Refresh()
                End Try
            Case "GotoLast"
                Try
                    ' Follows the last child at each level down to a leaf, which is the
                    ' bottom-most row, then scrolls to the maximum.
                    Dim Node As TGNodes.Node = m_RowNodes(0)
                    While Node.ChildCount <> 0
                        Node = m_RowNodes(Node.Children(Node.ChildCount - 1))
                    End While
                    SelectCurrentRow(Node.DataLink, False, False, False, True)
                Catch ex As Exception
                Finally
                    If m_ScrollV.Visible Then
                        m_ScrollV.Value = m_ScrollV.Max
                    End If
                    Me.Refresh()
                End Try
            Case "OpenItem"
                ' Opens the item only when an ID column is configured and present in the table.
                If (m_IDColumn <> "") AndAlso m_Table.Columns(m_IDColumn) Then SelectedAction("defaultaction")
            ' The next ID and the selected IDs are recorded before "delete" runs, so they reflect
            ' the table as it was before the action.
            Case "DeleteItem" : RememberNextID(m_Table.CurrentRowIndex) : RememberSelectedIDs() : SelectedAction("delete")
            Case "Remove" : RememberNextID(m_Table.CurrentRowIndex) : RememberSelectedIDs() : SelectedAction("removenode")
            Case "ExcelExport"
                ' Export needs the user's Use permission on the fixed permission key. OLAP grids
                ' never export through this path.
                If Not m_Portal.User.HasPermissionStatic("e40f897f-2aa8-4b93-b876-8108b0142281", ItemPermission.Use, Nothing, 0L, Nothing) Then Exit Sub
                If m_Style = StyleTypes.OLAP Then Exit Sub
                ExcelExportNormal()
            Case "Indent"
                Indent()
            Case "Outdent"
                Outdent()
            Case "CollapseAll" : ExpandCollapseAll(False)
            Case "ExpandAll" : ExpandCollapseAll(True)
            Case "UseInvisibleWhere"
                UseInvisibleWhere = (Not m_UseInvisibleWhere)
            Case "AddStreamProperty" : AddStreamProperty()
            Case "RemoveStreamProperty" : RemoveStreamProperty()
            Case "FilterContainerVisible" : FilterControlsVisible = Not FilterControlsVisible
            Case "ViewBrowser" : m_Views.ShowBrowser()
            Case "SaveViews"
                ' Only a drop-down can save views; its selected entry chooses between Save and
                ' SaveAs, and any other key does nothing.
                If Not TypeOf sender Is Tools.DropDownButtonMenuItem Then Exit Sub
                Dim DDBM As Tools.DropDownButtonMenuItem = CType(sender, Tools.DropDownButtonMenuItem)
                If DDBM.SelectedItem Is Nothing Then Exit Sub
                Select Case DDBM.SelectedItem.m_Key
                    Case "SaveView" : m_Views.Save()
                    Case "SaveViewAs" : m_Views.SaveAs()
                End Select
            Case "MarkItemRead" : MarkItem(True)
            Case "MarkItemUnRead" : MarkItem(False)
            Case "SeriesMutation"
            Case "FilterData"
                ' Both filter cases need a selected header that has a column filter. FilterDataAll
                ' selects every value and then reloads.
                If Not m_SelectedHeader.Header Is Nothing AndAlso Not m_SelectedHeader.Header.m_ColumnsFilter Is Nothing Then
                    FilterColumn(m_SelectedHeader.Header.Caption)
                    RefreshData()
                End If
            Case "FilterDataAll"
                If Not m_SelectedHeader.Header Is Nothing AndAlso Not m_SelectedHeader.Header.m_ColumnsFilter Is Nothing Then
                    m_SelectedHeader.Header.m_ColumnsFilter.SelectValues(True)
                    RefreshData()
                End If
            Case "FilterSelectedRow"
                ' The filter to add is read from the menu item's "SelectedFilter" value and
                ' appended to the filter bar's selection.
                Dim piti As SimpleSQLFilter = CType(sender("SelectedFilter"), SimpleSQLFilter)
                m_TB_FilterBar.AddFilterToSelection(piti)
            Case Else
                ' Action menu items are skipped here. For other keys, the second dot-separated
                ' segment of FullKey decides: "X.objectactions.Y" or "X.contextobjectactions.Y"
                ' (any case) runs sender.Key as a selected action.
                If TypeOf sender Is ActionMenuItem Then Exit Sub
                Dim spli As String() = Split(sender.FullKey, ".")
                If String.Equals(spli(1), "objectactions", StringComparison.InvariantCultureIgnoreCase) OrElse
                   String.Equals(spli(1), "contextobjectactions", StringComparison.InvariantCultureIgnoreCase) Then
                    SelectedAction(sender.Key)
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Chart menu keys are prefixed with this grid's GUID, and only the first series is changed.
    ''' After the external event, the renderer index comes from the selected entry's key, and legend
    ''' visibility follows the Checked state.
    ''' </summary>
    Private Sub m_ChartMItem_OnClick(sender As Tools.MenuItem, Button As MouseButtons) Handles m_ChartMItem.OnClick
        If Not m_LastCanReceiveFocus Then Exit Sub
        Dim EventKey As String = sender.Key
        Dim DI As New Forms.ControlEventArg("MenuItem." & EventKey, Nothing)
        Container.RaiseControlEvent(Me, DI)
        If DI.Handled Then Exit Sub
        Select Case sender.Key
            Case Me.GUID & "ChartRenderer"
                Dim Index As Integer = CType(CType(sender, DropDownButtonMenuItem).SelectedItem.m_Key, Integer)
                Me.m_Chart.Series(0).RenderHint.SetRenderer(CType(Index, ChartRenderer.Type))
                Me.m_Chart.RefreshDataLocal()
            Case Me.GUID & "ChartLegend"
                Me.m_Chart.Series(0).m_Legend.m_Visible = sender.Checked
                Me.m_Chart.RefreshDataLocal()
        End Select
    End Sub
    ''' <summary>
    ''' Checks the permission against the current row's security group and item ID. With no rows, no
    ''' ID column or no current row it returns True, and any exception also yields True.
    ''' </summary>
    Private Function HasPermissionStatic(Key As ItemPermission) As Boolean
        Try
            If (m_Table.RowCount > 0 AndAlso m_Table.Columns(Me.IDColumn) AndAlso m_Table.CurrentRowIndex > -1) Then
                Dim ItemID As Long = CType(m_Table.GetValue(Me.IDColumn), Long)
                Return m_Portal.User.HasPermissionStatic(Me.GetSecurityGroupGUID(m_Table.CurrentRowIndex), Key, Nothing, ItemID, Container.BusinessItem)
            Else
                Return True
            End If
        Catch ex As Exception
            Return True
        End Try
    End Function
#If TREEGRID_FIELDS_REPEATED Then
    ''' <summary>
    ''' m_CubeBI supplies the cube ID for OLAP refreshes, and m_UseInvisibleWhere holds the state
    ''' flipped by the UseInvisibleWhere menu item.
    ''' </summary>
    Private m_CubeBI As Cube, m_UseInvisibleWhere As Boolean
#End If
    ''' <summary>
    ''' Returns whether a menu item is enabled. Hierarchical grids collect the IDs of the current
    ''' node, its parent, and its previous and next neighbours, and these go into a
    ''' QueryMenuItemEnabled event for container handlers.
    ''' </summary>
    Private Function QueryMenuItemControlEvent(Key As String, Optional EnableIfNotHandled As Boolean = False, Optional CheckIndent As Boolean = False, Optional CheckOutdent As Boolean = False) As Boolean
        Dim Source_ParentID As Long = 0, Source_ID As Long = 0, Source_BOID As Long = 0,
            SourceNext_ID As Long = 0, SourceNext_BOID As Long = 0,
            SourcePrevious_ID As Long = 0, SourcePrevious_BOID As Long = 0
        Dim CheckIndent2 As Boolean = False, CheckOutdent2 As Boolean = False

        If m_CurrentNodeIndex >= 0 AndAlso m_Style = StyleTypes.Hierarchical Then
            With m_RowNodes(m_CurrentNodeIndex)
                'ParentID
                If m_Table.Columns(m_IDColumn) Then
                    ' A parent at index 0 is the root, so top-level nodes report parent ID 0.
                    If .ParentIndex = 0 Then
                        Source_ParentID = 0
                    Else
                        With m_RowNodes(.ParentIndex)
                            Dim r As Integer = .DataLink
                            If r >= 0 AndAlso r < m_Table.RowCount Then Source_ParentID = CType(m_Table.GetValue(r, m_IDColumn), Long)
                        End With
                    End If
                End If
                'Previous_ID
                Dim prev As Integer = m_RowNodes(.Index).GetPreviousIndex
                If prev <> -1 Then
                    With m_RowNodes(prev)
                        Dim r As Integer = .DataLink
                        If r >= 0 AndAlso r < m_Table.RowCount Then
                            If m_Table.Columns(m_IDColumn) Then SourcePrevious_ID = CType(m_Table.GetValue(r, m_IDColumn), Long)
                            If m_Table.Columns(m_BOIDColumn) Then SourcePrevious_BOID = CType(m_Table.GetValue(r, m_BOIDColumn), Long)
                        End If
                    End With
                End If
                'Next_ID
                Dim nexti As Integer = m_RowNodes(.Index).GetNextIndex
                If nexti <> -1 Then
                    With m_RowNodes(nexti)
                        Dim r As Integer = .DataLink
                        If r >= 0 AndAlso r < m_Table.RowCount Then
                            If m_Table.Columns(m_IDColumn) Then SourceNext_ID = CType(m_Table.GetValue(r, m_IDColumn), Long)
                            If m_Table.Columns(m_BOIDColumn) Then SourceNext_BOID = CType(m_Table.GetValue(r, m_BOIDColumn), Long)
                        End If
                    End With
                End If
                'Source_ID and Source_BOID
                Dim w As Integer = m_RowNodes(.Index).DataLink
                If w >= 0 AndAlso w < m_Table.RowCount Then
                    If m_Table.Columns(m_BOIDColumn) Then Source_BOID = CType(m_Table.GetValue(w, m_BOIDColumn), Long)
                    If m_Table.Columns(m_IDColumn) Then Source_ID = CType(m_Table.GetValue(w, m_IDColumn), Long)
                End If

                ' Outdent needs a Level above 1, so nodes at level 1 or less cannot move up.
                If CheckOutdent Then
                    CheckOutdent2 = True
                    If .Level <= 1 Then
                        CheckOutdent2 = False
                    End If
                End If

                ' Indent needs a previous sibling: the first child of its parent cannot be
                ' indented.
                If CheckIndent Then
                    CheckIndent2 = True
                    If m_RowNodes(.ParentIndex).Children(0) = .Index Then
                        CheckIndent2 = False
                    End If
                End If
            End With
        End If
        ' Returns early without raising the event while the control is not yet visible or when the
        ' requested indent or outdent rule fails. For example, CheckIndent on a first child
        ' returns False, and so does CheckIndent with no current node, since CheckIndent2 then
        ' stays False.
        If NotYetVisible OrElse (CheckIndent AndAlso Not CheckIndent2) OrElse (CheckOutdent AndAlso Not CheckOutdent2) Then
            If CheckIndent Then
                Return CheckIndent2
            ElseIf CheckOutdent Then
                Return CheckOutdent2
            Else
                Return EnableIfNotHandled
            End If
        End If
        Dim piqme As New QueryMenuItemEnabled With {.Key = Key, .Source_ID = Source_ID, .Source_BOID = Source_BOID, .Source_ParentID = Source_ParentID,
                                                    .SourcePrevious_ID = SourcePrevious_ID, .SourcePrevious_BOID = SourcePrevious_BOID,
                                                    .SourceNext_ID = SourceNext_ID, .SourceNext_BOID = SourceNext_BOID}
        ' Return is preset to EnableIfNotHandled, so a handler that sets Handled without changing
        ' Return keeps that default.
        piqme.Return = EnableIfNotHandled
        Container.RaiseControlEvent(Me, piqme)
        If piqme.Handled Then
            Return piqme.Return
        Else
            ' When no handler answers, the indent or outdent rule decides, or EnableIfNotHandled
            ' for other keys.
            If CheckIndent Then
                Return CheckIndent2
            ElseIf CheckOutdent Then
                Return CheckOutdent2
            Else
                Return EnableIfNotHandled
            End If
        End If
    End Function

#End Region

End Class
End Namespace
