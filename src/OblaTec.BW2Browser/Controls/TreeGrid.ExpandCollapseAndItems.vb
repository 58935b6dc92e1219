' Drives the grid's expand and collapse state and opens or creates the business items and links
' behind its cells. Node trees (row nodes, and column nodes in OLAP style) keep index 0 as a root
' that is never toggled. Every user-visible toggle goes through ExpandIndex or CollapseIndex,
' which also record the choice via UpdateUserExpandeds. In single-expanded behaviour,
' SetSingleExpandedRow collapses the previously opened branch before remembering the new key. The
' item methods wrap business-item dialogs in ExecuteAsInteractive, and OpenLink sends a cell value
' to a browse, call, web or mail action depending on its shape and the column's property content
' type.
Imports OblaTec.BW2Browser.ComponentModel
Imports Nortavex
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos

Namespace Controls
Partial Public Class TreeGrid
    Inherits Forms.Control

#Region " Declarations "

#End Region

#Region " Expand Collapse "
    ''' <summary>
    ''' Collapses the branch opened before so that only one branch stays expanded. The old chain is
    ''' collapsed only when the IsAncestor check on the new node against the old key fails. If the
    ''' old node sits below the new node's parent, the parent chain is kept: with the new node at
    ''' level 3, UpToLevel is 2, so only old-chain nodes deeper than level 2 are collapsed. The key
    ''' is always stored afterwards, including an empty one.
    ''' </summary>
    Private Sub SetSingleExpandedRow(ByVal Nodes As Grid.TGNodes, ByVal Key As String)
        If Key <> "" Then
            If Key <> m_SingleExpandedKeyRow AndAlso m_SingleExpandedKeyRow <> "" Then
                If Nodes.Item(Key).IsAncestor(m_SingleExpandedKeyRow) = False Then
                    Dim UpToLevel As Integer = 0
                    ' A ParentIndex of 0 means the old node hangs directly under the root, so the
                    ' whole old chain is collapsed.
                    If Nodes.Item(m_SingleExpandedKeyRow).ParentIndex <> 0 Then
                        If Nodes.Item(m_SingleExpandedKeyRow).IsAncestor(Nodes.Item(Nodes.Item(Key).ParentIndex).Key) Then
                            UpToLevel = Nodes.Item(Key).Level - 1
                        End If
                    End If
                    CollapseSingleToLevel(m_RowNodes, m_SingleExpandedKeyRow, UpToLevel)
                End If
            End If
        End If
        m_SingleExpandedKeyRow = Key
    End Sub

    Private Sub SetSingleExpandedCol(ByVal Key As String)
        m_SingleExpandedKeyCol = Key
    End Sub

    ''' <summary>
    ''' Walks from the node up through its parents, collapsing each one until it reaches a node at
    ''' or above ToLevel or the root at index 0. The default of 0 collapses the full chain. Calls
    ''' Nodes.SetExpanded directly, so the user-expanded record is not updated.
    ''' </summary>
    Private Sub CollapseSingleToLevel(ByVal Nodes As Grid.TGNodes, ByVal Key As String, Optional ByVal ToLevel As Integer = 0)
        Dim Node As Grid.TGNodes.Node = Nodes.Item(Key)
        Do While Node.Index > 0
            If Node.Level <= ToLevel Then
                Exit Do
            End If
            Nodes.SetExpanded(Node.Index, False)
            Node = Nodes.Item(Node.ParentIndex)
        Loop
    End Sub

    ''' <summary>
    ''' Expands the node and every ancestor up to, but not including, the root, so that the node
    ''' becomes visible.
    ''' </summary>
    Private Sub ExpandSingleToRoot(ByVal Nodes As Grid.TGNodes, ByVal Key As String)
        Dim Node As Grid.TGNodes.Node = Nodes.Item(Key)
        Do While Node.Index > 0
            Nodes.SetExpanded(Node.Index, True)
            Node = Nodes.Item(Node.ParentIndex)
        Loop
    End Sub

    ''' <summary>
    ''' Descends from the root while each node has exactly one child, expanding each child on the
    ''' way. A single top-level branch therefore opens until the first node with zero or several
    ''' children. The root itself is not toggled.
    ''' </summary>
    Private Sub ExpandRootNode(ByVal Nodes As Grid.TGNodes)
        Dim Node As Grid.TGNodes.Node = Nodes.Item(0)
        Do While Node.ChildCount = 1
            Node = Nodes.Item(Node.Children(0))
            Nodes.SetExpanded(Node.Index, True)
        Loop
    End Sub

    ''' <summary>
    ''' Acts only on a real state change, so repeated calls do not re-record the user's expand
    ''' choice.
    ''' </summary>
    Private Sub ExpandIndex(ByVal Nodes As Grid.TGNodes, ByVal NodeIndex As Integer)
        If Not Nodes.Item(NodeIndex).Expanded Then
            Nodes.SetExpanded(NodeIndex, True)
            Me.UpdateUserExpandeds(Nodes, Nodes.Item(NodeIndex).Key, True)
        End If
    End Sub

    Private Sub CollapseIndex(ByVal Nodes As Grid.TGNodes, ByVal NodeIndex As Integer)
        If Nodes.Item(NodeIndex).Expanded Then
            Nodes.SetExpanded(NodeIndex, False)
            Me.UpdateUserExpandeds(Nodes, Nodes.Item(NodeIndex).Key, False)
        End If
    End Sub

    ''' <summary>
    ''' Recursively expands the node and its descendants. MinLevel grows by one per depth, and only
    ''' nodes at or below it that have children are expanded or visited. Leaves are never toggled.
    ''' </summary>
    Private Sub ExpandFromIndex(ByVal Nodes As Grid.TGNodes, ByVal NodeIndex As Integer, ByVal MinLevel As Integer)
        If Nodes.Item(NodeIndex).Level >= MinLevel Then
            If Nodes.Item(NodeIndex).ChildCount > 0 Then
                ExpandIndex(Nodes, NodeIndex)
            End If
        End If
        ' Children are compared against the next level, so the recursion follows the depth of the
        ' tree.
        MinLevel += 1
        For ChildIndex As Integer = 0 To Nodes.Item(NodeIndex).ChildCount - 1
            Dim ChildNode As Integer = Nodes.Item(NodeIndex).Children(ChildIndex)
            If Nodes.Item(ChildNode).Level >= MinLevel Then
                If Nodes.Item(ChildNode).ChildCount > 0 Then
                    ExpandFromIndex(Nodes, ChildNode, MinLevel)
                End If
            End If
        Next ChildIndex
    End Sub

    ''' <summary>
    ''' Mirror of ExpandFromIndex: recursively collapses every node with children in the subtree,
    ''' using the same level filter.
    ''' </summary>
    Private Sub CollapseFromIndex(ByVal Nodes As Grid.TGNodes, ByVal NodeIndex As Integer, ByVal MinLevel As Integer)
        If Nodes.Item(NodeIndex).Level >= MinLevel Then
            If Nodes.Item(NodeIndex).ChildCount > 0 Then
                CollapseIndex(Nodes, NodeIndex)
            End If
        End If
        MinLevel += 1
        For ChildIndex As Integer = 0 To Nodes.Item(NodeIndex).ChildCount - 1
            Dim ChildNode As Integer = Nodes.Item(NodeIndex).Children(ChildIndex)
            If Nodes.Item(ChildNode).Level >= MinLevel Then
                If Nodes.Item(ChildNode).ChildCount > 0 Then
                    CollapseFromIndex(Nodes, ChildNode, MinLevel)
                End If
            End If
        Next ChildIndex
    End Sub

    ''' <summary>
    ''' Flat scan over all nodes except the root. Each node with children at Level or deeper is
    ''' collapsed. With Level 2, nodes on levels 2, 3 and below collapse, while levels 0 and 1 keep
    ''' their state.
    ''' </summary>
    Private Sub CollapseFromLevel(ByVal Nodes As Grid.TGNodes, ByVal Level As Integer)
        For Index As Integer = 1 To Nodes.Count - 1
            If Nodes.Item(Index).Level >= Level Then
                If Nodes.Item(Index).ChildCount > 0 Then
                    CollapseIndex(Nodes, Index)
                End If
            End If
        Next Index
    End Sub

    ''' <summary>
    ''' Same flat scan as CollapseFromLevel, expanding instead.
    ''' </summary>
    Private Sub ExpandFromLevel(ByVal Nodes As Grid.TGNodes, ByVal Level As Integer)
        For Index As Integer = 1 To Nodes.Count - 1
            If Nodes.Item(Index).Level >= Level Then
                If Nodes.Item(Index).ChildCount > 0 Then
                    ExpandIndex(Nodes, Index)
                End If
            End If
        Next Index
    End Sub

    ''' <summary>
    ''' Does nothing in single-expanded behaviour, where one open branch is kept by
    ''' SetSingleExpandedRow. A selected row header limits the action to its subtree. Otherwise the
    ''' selected group header picks the tree and the starting level.
    ''' </summary>
    Private Sub ExpandCollapseAll(ByVal Expand As Boolean)
        If Not m_BehaviourStyle = BehaviourStyleTypes.SingleExpanded Then
            If m_SelectedRowHeader IsNot Nothing Then
                Dim RowIndex As Integer = m_SelectedRowHeader.m_Node.Index
                Dim RowLevel As Integer = m_SelectedRowHeader.m_Node.Level
                If Expand Then
                    ExpandFromIndex(m_RowNodes, RowIndex, RowLevel)
                Else
                    CollapseFromIndex(m_RowNodes, RowIndex, RowLevel)
                End If
                ' The row header selection is used once and then cleared, so the next call works
                ' on levels again.
                m_SelectedRowHeader = Nothing
            Else
                Dim Nodes As Grid.TGNodes = m_RowNodes
                If m_Style = StyleTypes.OLAP Then
                    If m_SelectedHeader.Source = HeaderSources.ColGC Then
                        Nodes = m_ColNodes
                    End If
                End If
                ' With no header selected, Level stays 0 and every node with children is affected.
                ' A group header at index 1 gives level 2.
                Dim Level As Integer = 0
                If m_SelectedHeader.Header IsNot Nothing Then
                    If m_SelectedHeader.Source = HeaderSources.RowGC Then
                        Level = m_SelectedHeader.Header.Index + 1
                    ElseIf m_Style = StyleTypes.OLAP Then
                        If m_SelectedHeader.Source = HeaderSources.ColGC Then
                            Level = m_SelectedHeader.Header.Index + 1
                        End If
                    End If
                End If
                If Expand Then
                    ExpandFromLevel(Nodes, Level)
                Else
                    CollapseFromLevel(Nodes, Level)
                End If
            End If
            ' Expanding or collapsing changes the number of visible rows, so layout is
            ' recalculated before repainting.
            Me.OnResize(Me.Position, Me.Size)
            Me.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Only hierarchical style is handled, and it needs the ID column to be present. The ID is
    ''' mapped to a table row, and the first node linked to that row is toggled. A leaf node ends
    ''' the search without any change. In single-expanded behaviour ExpandChilds is ignored, and the
    ''' previously opened branch is collapsed instead.
    ''' </summary>
    Public Sub ExpandRow(ByVal ID As Long, ByVal ExpandChilds As Boolean)
        If m_Style = StyleTypes.Hierarchical Then
            If m_Table.Columns(Me.IDColumn) Then
                Dim RowIndex As Integer = m_Table.GetRowIndex(ID, Me.IDColumn)
                If RowIndex >= 0 AndAlso RowIndex < m_Table.RowCount Then
                    ' Linear search from 1 because index 0 is the root, which has no data row.
                    For Row As Integer = 1 To m_RowNodes.Count - 1
                        Dim Node As Grid.TGNodes.Node = m_RowNodes.Item(Row)
                        If Node.DataLink = RowIndex Then
                            If Node.ChildCount > 0 Then
                                If m_BehaviourStyle = BehaviourStyleTypes.SingleExpanded Then
                                    ExpandIndex(m_RowNodes, Row)
                                    SetSingleExpandedRow(m_RowNodes, Node.Key)
                                Else
                                    If ExpandChilds Then
                                        ExpandFromIndex(m_RowNodes, Row, Node.Level)
                                    Else
                                        ExpandIndex(m_RowNodes, Row)
                                    End If
                                End If
                                ' Scrolling, layout and repaint run only when a node was actually
                                ' toggled.
                                Me.CalcScrollVertical()
                                Me.OnResize(Me.Position, Me.Size)
                                Me.Refresh()
                            End If
                            Exit For
                        End If
                    Next Row
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Counterpart of ExpandRow with the same lookup. In single-expanded behaviour the collapsed
    ''' node's key still becomes the remembered single key, so the next expand compares against it.
    ''' </summary>
    Public Sub CollapseRow(ByVal ID As Long, ByVal CollapseChilds As Boolean)
        If m_Style = StyleTypes.Hierarchical Then
            If m_Table.Columns(Me.IDColumn) Then
                Dim RowIndex As Integer = m_Table.GetRowIndex(ID, Me.IDColumn)
                If RowIndex >= 0 AndAlso RowIndex < m_Table.RowCount Then
                    For Row As Integer = 1 To m_RowNodes.Count - 1
                        Dim Node As Grid.TGNodes.Node = m_RowNodes.Item(Row)
                        If Node.DataLink = RowIndex Then
                            If Node.ChildCount > 0 Then
                                If m_BehaviourStyle = BehaviourStyleTypes.SingleExpanded Then
                                    CollapseIndex(m_RowNodes, Row)
                                    SetSingleExpandedRow(m_RowNodes, Node.Key)
                                Else
                                    If CollapseChilds Then
                                        CollapseFromIndex(m_RowNodes, Row, Node.Level)
                                    Else
                                        CollapseIndex(m_RowNodes, Row)
                                    End If
                                End If
                                Me.CalcScrollVertical()
                                Me.OnResize(Me.Position, Me.Size)
                                Me.Refresh()
                            End If
                            Exit For
                        End If
                    Next Row
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Expands every ancestor of the current node up to the root so that it becomes visible. The
    ''' node itself is left as it is. No layout or repaint is done here.
    ''' </summary>
    Public Sub ExpandCurrentRowParent()
        If m_CurrentNodeIndex >= 0 AndAlso m_CurrentNodeIndex < m_RowNodes.Count Then
            Dim ParentIndex As Integer = m_RowNodes.Item(m_CurrentNodeIndex).ParentIndex
            Do While ParentIndex > 0
                ExpandIndex(m_RowNodes, ParentIndex)
                ParentIndex = m_RowNodes.Item(ParentIndex).ParentIndex
            Loop
        End If
    End Sub
#End Region

#Region " Item "
    ''' <summary>
    ''' Returns True when the container's item is already locked, or when it is databound and Lock()
    ''' fails. Items of other object types always give False.
    ''' </summary>
    Private Function LockBusinessItem() As Boolean
        If Me.Container.BusinessItem.Locked Then
            Return True
        ElseIf Me.Container.BusinessItem.BusinessObject.Type = BusinessObjectInfo.ObjectType.Databound Then
            Return (Me.Container.BusinessItem.Lock() = False)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' CollectInfo is filled field by field without New, so it behaves as a value type here.
    ''' </summary>
    Private Function GetCollectInfo(ByVal ID As Long, ByVal IsLocked As Boolean) As CollectInfo
        Dim CInfo As CollectInfo
        CInfo.ItemID = ID
        CInfo.IsLocked = IsLocked
        Return CInfo
    End Function

    ''' <summary>
    ''' Adds an unlocked entry only when no entry with this ID exists. The lock flag of an existing
    ''' entry is left unchanged. A Nothing list is replaced by a new one, so callers must use the
    ''' returned list.
    ''' </summary>
    Private Function SetCollectIDExplicit(ByVal CollectInfo As ArrayList, ByVal ID As Long) As ArrayList
        If CollectInfo Is Nothing Then CollectInfo = New ArrayList

        For Each Item As CollectInfo In CollectInfo
            If Item.ItemID = ID Then
                Return CollectInfo
            End If
        Next Item

        CollectInfo.Add(GetCollectInfo(ID, False))
        Return CollectInfo
    End Function

    ''' <summary>
    ''' Sets the lock flag of the first entry with this ID, or appends a new entry. A Nothing list
    ''' is replaced, so the return value must be kept.
    ''' </summary>
    Private Function SetCollectID(ByVal CollectInfo As ArrayList, ByVal ID As Long, ByVal IsLocked As Boolean) As ArrayList
        If CollectInfo Is Nothing Then CollectInfo = New ArrayList

        For Index As Integer = 0 To CollectInfo.Count - 1
            Dim Item As CollectInfo = CType(CollectInfo.Item(Index), CollectInfo)
            If Item.ItemID = ID Then
                Item.IsLocked = IsLocked
                ' The item read from the list is a copy of the value, so it must be written back
                ' or the changed flag is lost.
                CollectInfo.Item(Index) = Item
                Return CollectInfo
            End If
        Next Index

        CollectInfo.Add(GetCollectInfo(ID, IsLocked))
        Return CollectInfo
    End Function

    ''' <summary>
    ''' With no GUID, uses the default business object info and, if there is none, the one named by
    ''' the current row's BOID column. With a GUID, uses the portal configuration. Lookup exceptions
    ''' are swallowed, so Nothing is a normal result.
    ''' </summary>
    Private Function GetBOInfoForNewItem(Optional ByVal ItemGUID As String = "") As IBrowseable
        Dim BOInfo As IBrowseable = Nothing
        If ItemGUID = "" Then
            BOInfo = Me.DefaultBusinessObjectInfo
            If BOInfo Is Nothing Then
                Try
                    BOInfo = GetBOInfoFromBOID(m_Table.CurrentRowIndex, BOIDColumn)
                Catch
                End Try
            End If
        Else
            Try
                BOInfo = (m_Portal.ConfigurationInfo.GetBrowseInfo(ItemGUID))
            Catch
            End Try
        End If

        Return BOInfo
    End Function

    Private Function CreateUserSettingsWizard() As BusinessObjects.BusinessItem
        Return Me.Container.BusinessItem.CreateItem("ff61a3fe-dac5-4bc4-a34d-943b6654bd10", False)
    End Function

    ''' <summary>
    ''' ByRef lets the caller's variable be cleared even when Close throws, since the exception is
    ''' discarded and Finally always runs.
    ''' </summary>
    Private Sub CloseBItem(ByRef BItem As BusinessObjects.BusinessItem)
        If BItem IsNot Nothing Then
            Try
                BItem.Close()
            Catch
            Finally
                BItem = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing for a missing BOInfo, for a cancelled insert dialog, or when the hierarchy
    ''' actions refuse. In hierarchical style without a parent column, a parent script is built
    ''' first and handed to the insert dialog. The new item then gets default values and is added to
    ''' the hierarchy.
    ''' </summary>
    Public Function NewItem(ByVal BOInfo As IBrowseable, _
    Optional ByVal ForceNormalStyle As Boolean = False) As BusinessObjects.BusinessItem
        If BOInfo Is Nothing Then Return Nothing
        Dim hIPItemInfo As AddHierarchicalItemInfo = Nothing
        Dim hParentIDs As OblaTec.BW2Browser.Database.DBScript = Nothing
        If m_Style = StyleTypes.Hierarchical Then
            If Not ForceNormalStyle Then
                If Me.m_HierarchicalParentColumn = String.Empty Then
                    If Not DoActionsOnHierarchy(True) Then Return Nothing
                    hParentIDs = GetHierarchicalNewScript(hIPItemInfo)
                End If
            End If
        End If

        Dim BItem As BusinessObjects.BusinessItem = Nothing
        Dim Interactive As IInteractive = ContainerFactory.GetItem(Of IInteractive)(Nothing)
        Interactive.Init(Me.Container.BusinessItem)
        ' BItem is assigned inside the lambda, so its value is only known after
        ' ExecuteAsInteractive returns.
        Me.Container.BusinessItem.ExecuteAsInteractive(Of IInteractive)(Sub(Item As IInteractive) BItem = Interactive.ShowInsert(Me, BOInfo, hParentIDs), Me)
        If BItem IsNot Nothing Then
            ' Repeats the condition from above so the created item is registered only when the
            ' hierarchical parent script was actually built.
            If m_Style = StyleTypes.Hierarchical AndAlso Not ForceNormalStyle AndAlso Me.m_HierarchicalParentColumn = String.Empty Then
                AddToHierarchicalCreatedItems(BItem, hIPItemInfo)
            End If
            SetDefaultValues(BItem)
            AddToHierarchy(BItem)
            Return BItem
        End If

        Return Nothing
    End Function

    Public Function OpenItemReadOnly() As Boolean
        ' Protection levels are compared as numbers, so any level ranked below ReadWrite forces
        ' read-only opening.
        Return (Me.ReadOnly OrElse ROByParent() OrElse CInt(Me.Protection) < CInt(RoleProtector.ProtectionLevel.ReadWrite))
    End Function

    ''' <summary>
    ''' Closes any item currently being edited before opening another. A normal request is turned
    ''' into read-only when OpenItemReadOnly says so, but an explicit read-only request is never
    ''' relaxed.
    ''' </summary>
    Public Function OpenItem(ByVal ID As Long, Optional ByVal BOID As Long = 0, Optional ByVal OpenStyle As BusinessObjects.BusinessItem.OpenStyle = BusinessObjects.BusinessItem.OpenStyle.Normal) As BusinessObjects.BusinessItem
        If Me.Container.BusinessItem Is Nothing Then Return Nothing
        CloseEditBItem()
        If OpenStyle <> BusinessObjects.BusinessItem.OpenStyle.OpenReadOnly Then
            If OpenItemReadOnly() Then
                OpenStyle = BusinessObjects.BusinessItem.OpenStyle.OpenReadOnly
            End If
        End If

        Dim BItem As BusinessObjects.BusinessItem = Nothing
        Me.Container.BusinessItem.ExecuteAsInteractive(Of IInteractive)(Sub(Interactive As IInteractive) BItem = Interactive.ShowPropertiesEx(Me, ID, BOID, OpenStyle), Me)
        Return BItem
    End Function

    ''' <summary>
    ''' Accepts only absolute URIs with an http, https or mailto scheme. Anything that does not
    ''' parse gives False.
    ''' </summary>
    Private Shared Function IsWebOrMailLink(ByVal Value As String) As Boolean
        Dim Target As System.Uri = Nothing
        If Not System.Uri.TryCreate(Value, System.UriKind.Absolute, Target) Then Return False
        Return Target.Scheme = System.Uri.UriSchemeHttp OrElse Target.Scheme = System.Uri.UriSchemeHttps OrElse Target.Scheme = System.Uri.UriSchemeMailto
    End Function

    ''' <summary>
    ''' Chooses an action from the shape of the value. A 36-character value is browsed as a GUID. A
    ''' numeric value is an item ID whose matching property content type can start a call, a website
    ''' or an email, and otherwise the item is browsed. When no item results, the value is tried as
    ''' a web address, mail address or phone number.
    ''' </summary>
    Private Sub OpenLink(ByVal Value As String, ByVal ColumnHeader As Grid.TGHeaders.TGHeader)
        If Value = "" Then Return
        Dim BItem As BusinessObjects.BusinessItem = Nothing
        Dim OpenStyle As BusinessObjects.BusinessItem.OpenStyle = BusinessObjects.BusinessItem.OpenStyle.Normal
        If Value.Length = 36 Then
            Me.Container.BusinessItem.ExecuteAsInteractive(Of IInteractive)(Sub(Interactive As IInteractive) BItem = Interactive.ShowBrowseByGuid(Me, Value, OpenStyle), Me)
        ElseIf IsNumeric(Value) Then
            Dim ID As Long = CLng(Value)
            Dim CRow As Integer = m_Table.CurrentRowIndex
            If ColumnHeader IsNot Nothing Then
                If CRow >= 0 AndAlso CRow < m_Table.RowCount Then
                    Dim itemBOID As Long = m_Portal.Cache.GetItemBOID(ID)
                    If itemBOID = 0 Then itemBOID = m_Portal.GetItemBOID(ID)
                    Dim pInfos As PropertyInfos = m_Portal.ConfigurationInfo.BusinessObjectInfos(itemBOID).PropertyInfos
                    For Index As Integer = 0 To pInfos.Count - 1
                        Dim PInfo As PropertyInfo = pInfos(Index)
                        Dim Column As String = ColumnHeader.FieldName
                        ' A translate format such as "[{Name}]" names the real property, so the
                        ' brackets are stripped to compare against the property name.
                        If ColumnHeader.m_TranslateFormat <> "" Then
                            If InStr(ColumnHeader.m_TranslateFormat, "[{") > 0 Then
                                Column = ColumnHeader.m_TranslateFormat.Replace("[{", "")
                                Column = Column.Replace("}]", "")
                            End If
                        End If
                        If PInfo.m_Name = Column Then
                            Select Case PInfo.m_ContentType
                                Case PropertyInfo.ContentType.ctPhoneNumber, PropertyInfo.ContentType.ctCellPhone
                                    ' The number dialled comes from the current cell, not from the
                                    ' clicked value. The item is opened read-only before the call
                                    ' starts.
                                    Dim PhoneNumber As String = CStr(m_Table.GetValue(CRow, ColumnHeader.m_FieldIndex))
                                    Me.Container.BusinessItem.OpenItem(ID, itemBOID, BusinessObjects.BusinessItem.OpenStyle.OpenReadOnly)
                                    Me.Application.TelephoneHandler.CreateOutgoingCall(PhoneNumber)
                                    Exit Sub
                                Case PropertyInfo.ContentType.ctWebsite
                                    Dim Path As String = CStr(m_Table.GetValue(CRow, ColumnHeader.m_FieldIndex))
                                    If Path.StartsWith("http://") OrElse Path.StartsWith("https://") Then
                                        Process.Start(Path)
                                        Exit Sub
                                    ElseIf Path.StartsWith("www.", StringComparison.InvariantCultureIgnoreCase) Then
                                        Process.Start("http://" & Path)
                                        Exit Sub
                                    End If
                                Case PropertyInfo.ContentType.ctEmailAddress
                                    Dim EmailAddress As String = CStr(m_Table.GetValue(CRow, ColumnHeader.m_FieldIndex))
                                    ' The item is browsed first so the email can be created in its
                                    ' context. The browsed item is closed in Finally whether email
                                    ' creation works or not. If no mail item is created, the
                                    ' system mailto handler is used.
                                    If InStr(EmailAddress, "@") > 0 Then
                                        Me.Container.BusinessItem.ExecuteAsInteractive(Of IInteractive)(Sub(Interactive As IInteractive) BItem = Interactive.ShowBrowse(Me, ID, itemBOID, OpenStyle), Me)
                                        If BItem Is Nothing Then Return
                                        Dim NewMailItem As BusinessObjects.BusinessItem = Nothing
                                        Try
                                            Try
                                                NewMailItem = m_Portal.CreateEmail(EmailAddress, BItem)
                                            Catch
                                            End Try
                                            If NewMailItem Is Nothing Then
                                                Process.Start("mailto:" & EmailAddress)
                                            Else
                                                NewMailItem.Show()
                                            End If
                                        Finally
                                            BItem.Close()
                                        End Try
                                        Exit Sub
                                    End If
                            End Select
                        End If
                        PInfo = Nothing
                    Next Index
                End If
            End If
            ' Reached when no content-type action returned, including when there is no column
            ' header or current row.
            Me.Container.BusinessItem.ExecuteAsInteractive(Of IInteractive)(Sub(Interactive As IInteractive) BItem = Interactive.ShowBrowse(Me, ID, OpenStyle), Me)
        End If

        ' BItem is Nothing when the value was neither a GUID nor numeric, or when the browse
        ' dialog produced no item. Every fallback runs inside the Try, so failures are only
        ' traced.
        If BItem Is Nothing Then
            Try
                If Value.StartsWith("http://") OrElse Value.StartsWith("https://") Then
                    Process.Start(Value)
                ElseIf Value.StartsWith("www.", StringComparison.InvariantCultureIgnoreCase) Then
                    Process.Start("http://" & Value)
                ElseIf InStr(Value, "@") > 0 Then
                    Dim NewMailItem As BusinessObjects.BusinessItem = Nothing
                    Try
                        ' No context item is passed here because the value is not tied to a known
                        ' business item.
                        NewMailItem = m_Portal.CreateEmail(Value, Nothing)
                    Catch
                    End Try
                    If NewMailItem Is Nothing Then
                        Process.Start("mailto:" & Value)
                    Else
                        NewMailItem.Show()
                    End If
                Else
                    ' Looks up the current row's own item through the ID column to find out
                    ' whether the clicked column is a phone property. If it is, the raw value is
                    ' dialled.
                    Dim CRow As Integer = m_Table.CurrentRowIndex
                    If ColumnHeader IsNot Nothing Then
                        If CRow >= 0 AndAlso CRow < m_Table.RowCount Then
                            If m_Table.Columns(m_IDColumn) Then
                                Dim ID As Long = CLng(m_Table.GetValue(CRow, m_IDColumn))
                                Dim itemBOID As Long = m_Portal.Cache.GetItemBOID(ID)
                                Dim pInfos As PropertyInfos = m_Portal.ConfigurationInfo.BusinessObjectInfos(itemBOID).PropertyInfos
                                For Index As Integer = 0 To pInfos.Count - 1
                                    Dim PInfo As PropertyInfo = pInfos(Index)
                                    Dim Column As String = ColumnHeader.FieldName
                                    If ColumnHeader.m_TranslateFormat <> "" Then
                                        If InStr(ColumnHeader.m_TranslateFormat, "[{") > 0 Then
                                            Column = ColumnHeader.m_TranslateFormat.Replace("[{", "")
                                            Column = Column.Replace("}]", "")
                                        End If
                                    End If
                                    If PInfo.m_Name = Column Then
                                        Select Case PInfo.m_ContentType
                                            Case PropertyInfo.ContentType.ctPhoneNumber, PropertyInfo.ContentType.ctCellPhone
                                                Me.Container.BusinessItem.OpenItem(ID, itemBOID, BusinessObjects.BusinessItem.OpenStyle.OpenReadOnly)
                                                Me.Application.TelephoneHandler.CreateOutgoingCall(Value)
                                                Exit Sub
                                        End Select
                                    End If
                                    PInfo = Nothing
                                Next Index
                            End If
                        End If
                    End If

                    ' The last resort opens the value only when it is an absolute http, https or
                    ' mailto URI.
                    If IsWebOrMailLink(Value) Then
                        Process.Start(Value)
                    End If
                End If
            Catch ex As Exception
                TraceError(ex)
            End Try
        Else
            BItem.Show()
        End If
    End Sub
#End Region

End Class

End Namespace
