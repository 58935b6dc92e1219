' Keeps the rows of a tree grid as a tree stored in one flat array of Node structures, where index
' 0 is an expanded root and parents and children refer to each other by array index. Callers add,
' insert, move, remove, expand, resize and sort nodes through this class. Each change updates the
' parent's Children array, each moved child's ParentChildIndex and Level, and the cached
' ChildrenSize totals up the chain of expanded ancestors. Those totals let FindTop turn a vertical
' position into the row at that position by walking visible rows in pre-order with NextHierarchal.
' The class is also the IComparer that Array.Sort uses on child index arrays, ordering them by
' per-level data type and direction.
Namespace Controls.Grid
Friend Class TGNodes
    Implements IComparer
#Region "struct"
    ''' <summary>
    ''' A value type, so each node lives in its owner's m_Nodes array and anything returned through
    ''' Item is a copy. Its navigation methods read parent and sibling data through the Nodes back
    ''' reference, so that field must be set; AddNode, Clear and SetLinear set it.
    ''' </summary>
    Structure Node
        Public Nodes As TGNodes
        ''' <summary>
        ''' The node's own slot in m_Nodes; PrevHierarchal and IsAncestor use 0 to recognise the
        ''' root.
        ''' </summary>
        Public Index As Integer
        ''' <summary>
        ''' Optional; when non-empty it is registered in m_Keys so the string overloads can find the
        ''' node.
        ''' </summary>
        Public Key As String
        Public ParentChildIndex As Integer 'Index du node dans l'array de ses parents
        ''' <summary>
        ''' -1 only for the root; every upward walk stops on a negative parent.
        ''' </summary>
        Public ParentIndex As Integer
        ''' <summary>
        ''' Child indices in display order, with slots beyond ChildCount unused; SortChildren and
        ''' SetSortDesc trim it to exactly ChildCount entries.
        ''' </summary>
        Public Children() As Integer
        Public ChildCount As Integer ' Array can be larger than is in use
        ''' <summary>
        ''' The root is 0 and each child is its parent's level plus one; Compare and the per-level
        ''' tables are indexed from it.
        ''' </summary>
        Public Level As Integer
        ''' <summary>
        ''' Add defaults it to -1; SetLinear sets it to the row's zero-based position.
        ''' </summary>
        Public DataLink As Integer
        ''' <summary>
        ''' Compare reads this only when OriginSortKey converts to an empty string.
        ''' </summary>
        Public SortKey As Object
        Public OriginSortKey As Object
        Public Expanded As Boolean
        ''' <summary>
        ''' Height of this row, taken from the default size or, for level-1 rows in OutlookBigIcons
        ''' style, from the header size.
        ''' </summary>
        Public Size As Integer
        ''' <summary>
        ''' Sum over the children of each child's Size plus, if that child is expanded, the child's
        ''' own ChildrenSize. It keeps counting while this node is collapsed, but RootChildrenSize
        ''' stops passing changes upward at a collapsed node.
        ''' </summary>
        Public ChildrenSize As Integer
        ''' <summary>
        ''' Per-column values keyed by column index, created only by SetLocalValue and only for
        ''' nodes that have children.
        ''' </summary>
        Friend LocalValue As Hashtable
        ''' <summary>
        ''' Returns the node after this one in pre-order: the first child, else the next sibling,
        ''' else the next sibling of the nearest ancestor that has one, or -1 at the end. With
        ''' RespectExpanded, the children of a collapsed node are skipped, which makes this the next
        ''' visible row.
        ''' </summary>
        Public Function NextHierarchal(ByVal RespectExpanded As Boolean) As Integer
            Dim tmpParentIndex As Integer
            Dim tmpParentChildIndex As Integer
            If ChildCount > 0 Then
                If (Not (RespectExpanded)) OrElse Expanded Then
                    Return Children(0) ' first child
                End If
            End If
            ' A node directly under the root skips this sibling test and is handled by the climb
            ' below, which covers parent index 0.
            If ParentIndex > 0 Then
                If (Nodes.m_Nodes(ParentIndex).ChildCount - 1) > ParentChildIndex Then Return Nodes.m_Nodes(ParentIndex).Children(ParentChildIndex + 1)
            ElseIf ParentIndex < 0 Then
                Return -1
            End If
            ' Climbs in pairs: tmpParentChildIndex is the current node, read back through its
            ' parent's Children, and tmpParentIndex is that node's parent. The loop moves both up
            ' while the node is its parent's last child, and it stops on reaching the root.
            tmpParentIndex = ParentIndex
            tmpParentChildIndex = Nodes.m_Nodes(tmpParentIndex).Children(ParentChildIndex)
            While tmpParentIndex >= 0 AndAlso (Nodes.m_Nodes(tmpParentIndex).ChildCount - 1) <= Nodes.m_Nodes(tmpParentChildIndex).ParentChildIndex AndAlso tmpParentChildIndex > 0
                tmpParentIndex = Nodes.m_Nodes(tmpParentIndex).ParentIndex
                tmpParentChildIndex = Nodes.m_Nodes(tmpParentChildIndex).ParentIndex
            End While
            ' Example: the root has children [1,4] and node 1 has children [2,3]. From leaf 3 the
            ' climb sees that 3 is last under 1 and moves to the pair (0,1). It then finds that 1
            ' is not last under 0, so it returns the root's Children(1), which is 4.
            If tmpParentChildIndex > 0 Then
                Return Nodes.m_Nodes(tmpParentIndex).Children(Nodes.m_Nodes(tmpParentChildIndex).ParentChildIndex + 1)
            Else
                Return -1
            End If
        End Function
        ''' <summary>
        ''' Returns the pre-order predecessor: the deepest last descendant of the previous sibling,
        ''' stopping at collapsed nodes when RespectExpanded is set, or the parent when this is a
        ''' first child. For the root neither branch runs, so the Integer default 0 comes back.
        ''' </summary>
        Public Function PrevHierarchal(ByVal RespectExpanded As Boolean) As Integer
            Dim LastChildIndex As Integer
            If ParentChildIndex > 0 Then
                LastChildIndex = Nodes.m_Nodes(ParentIndex).Children(ParentChildIndex - 1)
                ' Example: if the previous sibling 5 has children [6,7] and 7 has children [8],
                ' the loop walks 5, 7, 8 and returns 8. This holds when 5 and 7 are expanded or
                ' when RespectExpanded is False.
                While Nodes.m_Nodes(LastChildIndex).ChildCount <> 0 AndAlso ((Not RespectExpanded) OrElse Nodes.m_Nodes(LastChildIndex).Expanded)
                    LastChildIndex = Nodes.m_Nodes(LastChildIndex).Children(Nodes.m_Nodes(LastChildIndex).ChildCount - 1)
                End While
                Return LastChildIndex
            ElseIf Index > 0 Then
                Return ParentIndex
            End If
        End Function
        ''' <summary>
        ''' Returns the next sibling in the parent's Children, or -1 for the last child. It reads
        ''' m_Nodes(ParentIndex), so ParentIndex must be a valid index.
        ''' </summary>
        Public Function GetNextIndex() As Integer
            If ParentChildIndex >= Nodes.m_Nodes(ParentIndex).ChildCount - 1 Then
                Return -1
            Else
                Return Nodes.m_Nodes(ParentIndex).Children(ParentChildIndex + 1)
            End If
        End Function
        ''' <summary>
        ''' Returns the previous sibling, or -1 for a first child.
        ''' </summary>
        Public Function GetPreviousIndex() As Integer
            If ParentChildIndex = 0 Then
                Return -1
            Else
                Return Nodes.m_Nodes(ParentIndex).Children(ParentChildIndex - 1)
            End If
        End Function
        ''' <summary>
        ''' Walks upward from the parent comparing keys and returns True at the first ancestor whose
        ''' Key matches. The root (Index 0) is never compared. A key that is empty or not registered
        ''' returns False without walking.
        ''' </summary>
        Public Function IsAncestor(ByVal Key As String) As Boolean
            Dim tmpNode As Node
            If Key = "" = True Then
                Return False
            Else
                If Nodes.m_Keys.ContainsKey(Key) = True Then
                    tmpNode = Nodes.m_Nodes(ParentIndex)
                    While tmpNode.Index > 0
                        If tmpNode.Key = Key Then
                            Return True
                        End If
                        tmpNode = Nodes.m_Nodes(tmpNode.ParentIndex)
                    End While
                End If
            End If
        End Function
        ''' <summary>
        ''' Trims Children to exactly ChildCount entries so Array.Sort sees no unused slots, then
        ''' sorts them with the owner as IComparer. Finally it rewrites each child's
        ''' ParentChildIndex to its new position. Sort calls this on m_Nodes(Index), so the new
        ''' Children array is stored on the node itself.
        ''' </summary>
        Public Sub SortChildren()
            ReDim Preserve Children(ChildCount - 1)
            System.Array.Sort(Children, Nodes)
            Dim i As Integer
            For i = 0 To ChildCount - 1
                Nodes.m_Nodes(Children(i)).ParentChildIndex = i
            Next
        End Sub
    End Structure
#End Region

#Region "member"
    ''' <summary>
    ''' Number of slots added to a Children array each time it fills.
    ''' </summary>
    Private m_ChildrenOverhead As Integer = 10
    ''' <summary>
    ''' Number of slots added to m_Nodes each time AddNode finds it full.
    ''' </summary>
    Private m_OverHead As Integer = 50
    ''' <summary>
    ''' Flat node store: slot 0 is the root, and slots at or past m_NodeCount are spare capacity.
    ''' </summary>
    Friend m_Nodes(0) As Node
    ''' <summary>
    ''' Number of slots in use, the root included, so an empty tree has a count of 1.
    ''' </summary>
    Private m_NodeCount As Integer
    ''' <summary>
    ''' Maps each non-empty node key to its index, with the empty key mapped to the root. For a
    ''' missing key the string overloads get Nothing, which CInt turns into 0, so they act on the
    ''' root.
    ''' </summary>
    Private m_Keys As Hashtable
    ''' <summary>
    ''' Size given to level-1 rows in OutlookBigIcons drawing style; the constructor without this
    ''' argument leaves it at 0.
    ''' </summary>
    Private m_DefaultOutlookBigIconsHeaderSize As Integer
    Private m_DefaultSize As Integer
    Friend m_DefaultExpanded As Boolean = False
    ''' <summary>
    ''' Descending flags indexed by a parent's level, which equals the child's level minus one as
    ''' Compare reads it.
    ''' </summary>
    Friend m_LevelSortDescs(0) As Boolean
    ''' <summary>
    ''' Data type per level, also indexed by child level minus one; Compare picks the conversion
    ''' from it.
    ''' </summary>
    Friend m_LevelDataTypes(0) As OblaTec.BW2Global.DataTypeEnum
    ''' <summary>
    ''' Deepest Level in use. AddToChildren only raises it, and FindMaxLevel recomputes it after
    ''' moves and removals.
    ''' </summary>
    Private m_MaxLevel As Integer
    Private m_TG As TreeGrid
#End Region

#Region "new"
    ''' <summary>
    ''' Stores the settings, then Clear builds the lone root with the default size.
    ''' </summary>
    Public Sub New(ByVal DefaultSize As Integer, ByVal TG As TreeGrid, Optional ByVal DefaultExpanded As Boolean = False)
        m_TG = TG
        m_DefaultSize = DefaultSize
        m_DefaultExpanded = DefaultExpanded
        Clear()
    End Sub

    ''' <summary>
    ''' Same as the other constructor, but also sets the header size used for level-1 rows in
    ''' OutlookBigIcons style.
    ''' </summary>
    Public Sub New(ByVal DefaultSize As Integer, ByVal DefaultOutlookBigIconsHeaderSize As Integer, ByVal TG As TreeGrid, Optional ByVal DefaultExpanded As Boolean = False)
        m_TG = TG
        m_DefaultSize = DefaultSize
        m_DefaultOutlookBigIconsHeaderSize = DefaultOutlookBigIconsHeaderSize
        m_DefaultExpanded = DefaultExpanded
        Clear()
    End Sub
#End Region

#Region "properties"
    Friend ReadOnly Property DefaultSize() As Integer
        Get
            Return m_DefaultSize
        End Get
    End Property
#End Region

#Region "add, insert, remove"
    ''' <summary>
    ''' Claims the next free slot without linking it into the tree, so callers must attach it to a
    ''' parent. When the array is full it grows by m_OverHead slots. Each new node gets a Children
    ''' array with upper bound m_ChildrenOverhead, which is 11 slots.
    ''' </summary>
    Private Function AddNode() As Integer
        Dim newIndex As Integer
        ' Example: after Clear the upper bound is 0 and the count is 1, so the first add grows the
        ' array to upper bound 50. It grows again when the count reaches 51.
        If m_Nodes.GetUpperBound(0) < m_NodeCount Then
            ReDim Preserve m_Nodes(m_Nodes.GetUpperBound(0) + m_OverHead)
        End If
        newIndex = m_NodeCount
        ' ReDim without Preserve gives the slot a fresh Children array even if the slot held data
        ' before.
        ReDim m_Nodes(newIndex).Children(m_ChildrenOverhead)
        m_Nodes(newIndex).Nodes = Me
        m_Nodes(newIndex).Size = m_DefaultSize
        m_Nodes(newIndex).Expanded = m_DefaultExpanded
        m_Nodes(newIndex).Index = newIndex
        m_NodeCount += 1
        Return newIndex
    End Function

    ''' <summary>
    ''' An unknown ParentKey makes the Hashtable lookup return Nothing, which CInt turns into 0, so
    ''' the node goes under the root.
    ''' </summary>
    Public Sub Add(ByVal ParentKey As String, Optional ByVal Key As String = "", Optional ByVal Datalink As Integer = -1, Optional ByVal SortKey As String = "", Optional ByVal OriginSortKey As String = "")
        Add(CInt(m_Keys(ParentKey)), Key, Datalink, SortKey, OriginSortKey)
    End Sub

    ''' <summary>
    ''' Links the node before assigning its data, so AddToChildren has already applied level, size
    ''' and size totals. Registering a key that already exists makes Hashtable.Add throw after the
    ''' node is linked.
    ''' </summary>
    Public Sub Add(ByVal ParentIndex As Integer, Optional ByVal Key As String = "", Optional ByVal Datalink As Integer = -1, Optional ByVal SortKey As String = "", Optional ByVal OriginSortKey As String = "")
        Dim newIndex As Integer = AddNode()
        AddToChildren(ParentIndex, newIndex)
        m_Nodes(newIndex).DataLink = Datalink
        m_Nodes(newIndex).SortKey = SortKey
        m_Nodes(newIndex).OriginSortKey = OriginSortKey
        If Key <> "" Then
            m_Nodes(newIndex).Key = Key
            m_Keys.Add(Key, newIndex)
        End If
    End Sub

    ''' <summary>
    ''' Both keys go through the same CInt lookup, so an unknown key resolves to index 0.
    ''' </summary>
    Public Sub AddBefore(ByVal ParentKey As String, ByVal BeforeKey As String, Optional ByVal Key As String = "", Optional ByVal Datalink As Integer = -1, Optional ByVal SortKey As String = "", Optional ByVal OriginSortKey As String = "")
        AddBefore(CInt(m_Keys(ParentKey)), CInt(m_Keys(BeforeKey)), Key, Datalink, SortKey, OriginSortKey)
    End Sub

    ''' <summary>
    ''' Inserts a new node at the position of BeforeIndex among the children of ParentIndex,
    ''' shifting that node and later siblings one place right. BeforeIndex must already be a child
    ''' of ParentIndex, because only its ParentChildIndex is used. The children are copied into a
    ''' fresh array rather than shifted in place.
    ''' </summary>
    Public Sub AddBefore(ByVal ParentIndex As Integer, ByVal BeforeIndex As Integer, Optional ByVal Key As String = "", Optional ByVal Datalink As Integer = -1, Optional ByVal SortKey As String = "", Optional ByVal OriginSortKey As String = "")
        Dim newIndex As Integer = AddNode()
        Dim BeforeChildIndex As Integer = m_Nodes(BeforeIndex).ParentChildIndex
        Dim newChildren() As Integer
        Dim Index As Integer

        m_Nodes(newIndex).ParentIndex = ParentIndex

        ' A full array gets m_ChildrenOverhead extra slots so the shift by one has room.
        If m_Nodes(ParentIndex).Children.GetUpperBound(0) < m_Nodes(ParentIndex).ChildCount Then
            ReDim newChildren(m_Nodes(ParentIndex).Children.GetUpperBound(0) + m_ChildrenOverhead)
        Else
            ReDim newChildren(m_Nodes(ParentIndex).Children.GetUpperBound(0))
        End If
        If BeforeChildIndex > 0 Then Array.Copy(m_Nodes(ParentIndex).Children, 0, newChildren, 0, BeforeChildIndex)
        ' Example: with children [5,7,9], inserting before 7 (position 1) copies [5] and then
        ' moves [7,9] to positions 2 and 3. The new index goes to position 1, and the loop below
        ' renumbers 7 to 2 and 9 to 3.
        Array.Copy(m_Nodes(ParentIndex).Children, BeforeChildIndex, newChildren, BeforeChildIndex + 1, m_Nodes(ParentIndex).ChildCount - BeforeChildIndex)
        newChildren(BeforeChildIndex) = newIndex
        m_Nodes(newIndex).ParentChildIndex = BeforeChildIndex

        For Index = BeforeChildIndex + 1 To m_Nodes(ParentIndex).ChildCount
            m_Nodes(newChildren(Index)).ParentChildIndex = Index
        Next
        m_Nodes(ParentIndex).Children = newChildren
        m_Nodes(ParentIndex).ChildCount += 1

        m_Nodes(newIndex).Level = m_Nodes(ParentIndex).Level + 1
        ' Same rule as in AddToChildren: level-1 rows in OutlookBigIcons style take the header
        ' size.
        If m_TG.DrawingStyle = TreeGrid.DrawingStyleTypes.OutlookBigIcons AndAlso m_Nodes(newIndex).Level = 1 Then
            m_Nodes(newIndex).Size = m_DefaultOutlookBigIconsHeaderSize
        End If
        ' Adds only the new row's own Size, since a new node has no children yet.
        RootChildrenSize(ParentIndex, m_Nodes(newIndex).Size)

        m_Nodes(newIndex).DataLink = Datalink

        m_Nodes(newIndex).SortKey = SortKey
        m_Nodes(newIndex).OriginSortKey = OriginSortKey
        If Key <> "" Then
            m_Nodes(newIndex).Key = Key
            m_Keys.Add(Key, newIndex)
        End If
    End Sub

    ''' <summary>
    ''' Unlike the other string overloads, an unknown key throws here instead of acting on the root.
    ''' </summary>
    Public Sub Remove(ByVal Key As String)
        If m_Keys.ContainsKey(Key) = False Then Throw New System.Exception("unknown Key !")
        Remove(CInt(m_Keys(Key)))
    End Sub

    ''' <summary>
    ''' Unlinks the node with Cut, which also subtracts its Size up the chain. It then lowers the
    ''' count by the node and its direct children and removes the node's key.
    ''' </summary>
    Public Sub Remove(ByVal Index As Integer)
        Cut(Index)
        m_NodeCount = m_NodeCount - 1 - m_Nodes(Index).ChildCount
        ' Starts at the node itself, so its own ChildrenSize becomes 0. When the node is expanded,
        ' the amount also leaves the ancestors reached through its ParentIndex, which still names
        ' the old parent after Cut.
        RootChildrenSize(Index, -m_Nodes(Index).ChildrenSize)
        If m_Keys.ContainsKey(m_Nodes(Index).Key) Then
            m_Keys.Remove(m_Nodes(Index).Key)
        End If
        ' Rescans because the removed node may have been the deepest.
        FindMaxLevel()
    End Sub

    ''' <summary>
    ''' Detaches a node from its parent's Children and subtracts the node's own Size up the chain.
    ''' It leaves the node's ParentIndex, Level and subtree alone. Callers read the old ParentIndex
    ''' afterwards to subtract the subtree's ChildrenSize, then relink or drop the node.
    ''' </summary>
    Private Sub Cut(ByVal Index As Integer)
        Dim ParentIndex As Integer
        Dim NewParentChildren() As Integer
        Dim OldParentIndex As Integer
        Dim OldParentChildIndex As Integer

        ParentIndex = m_Nodes(Index).ParentIndex


        ReDim NewParentChildren(m_Nodes(ParentIndex).Children.GetUpperBound(0))
        If m_Nodes(Index).ParentChildIndex > 0 Then
            Array.Copy(m_Nodes(ParentIndex).Children, 0, NewParentChildren, 0, m_Nodes(Index).ParentChildIndex)
        End If
        If m_Nodes(Index).ParentChildIndex < m_Nodes(ParentIndex).ChildCount - 1 Then
            ' Copies everything after the node, unused slots included, one position left; the new
            ' array keeps the old length.
            Array.Copy(m_Nodes(ParentIndex).Children, m_Nodes(Index).ParentChildIndex + 1, NewParentChildren, m_Nodes(Index).ParentChildIndex, m_Nodes(ParentIndex).Children.GetUpperBound(0) - m_Nodes(Index).ParentChildIndex)
        End If
        ' Example: children [4,6,8] with 6 at position 1 become [4,8]. The loop runs only for
        ' position 1 and sets 8's ParentChildIndex to 1.
        For OldParentChildIndex = m_Nodes(Index).ParentChildIndex To m_Nodes(ParentIndex).ChildCount - 2
            OldParentIndex = NewParentChildren(OldParentChildIndex)
            m_Nodes(OldParentIndex).ParentChildIndex = OldParentChildIndex
        Next
        m_Nodes(ParentIndex).Children = NewParentChildren
        m_Nodes(ParentIndex).ChildCount -= 1
        RootChildrenSize(ParentIndex, -m_Nodes(Index).Size)
    End Sub

    ''' <summary>
    ''' Drops all nodes and keys and builds a root that is expanded, has parent -1, has the default
    ''' size and is reachable through the empty key. The count is left at 1.
    ''' </summary>
    Public Sub Clear()
        ReDim m_Nodes(0)
        ReDim m_Nodes(0).Children(0)
        m_Nodes(0).Nodes = Me
        m_Nodes(0).Size = m_DefaultSize
        m_Nodes(0).Expanded = True
        m_Nodes(0).ParentIndex = -1
        m_NodeCount = 1
        m_Keys = New Hashtable
        m_Keys.Add("", 0)
        m_MaxLevel = 0
    End Sub


    ''' <summary>
    ''' Applies the current default size to every node in use through SetSize, so ChildrenSize
    ''' totals stay consistent. Level-1 rows in OutlookBigIcons style keep the header size.
    ''' </summary>
    Friend Sub ResetSize()
        Dim i As Integer
        For i = 0 To m_NodeCount - 1
            SetSize(i, m_DefaultSize)
        Next
    End Sub

    ''' <summary>
    ''' Moves a node and its subtree to the end of another parent's children, and leaves it
    ''' untouched if that is already its parent. Order matters: Cut runs first, then the subtree
    ''' total comes off the old chain while ParentIndex still names the old parent. AddToChildren
    ''' then adds the node's Size and resets ParentIndex, and finally the subtree total is added to
    ''' the new chain.
    ''' </summary>
    Public Sub SetNewParent(ByVal Index As Integer, ByVal NewParentIndex As Integer)
        If m_Nodes(Index).ParentIndex <> NewParentIndex Then
            If Index = NewParentIndex Then Throw New ArgumentException
            Cut(Index)
            If m_Nodes(Index).Expanded Then RootChildrenSize(m_Nodes(Index).ParentIndex, -m_Nodes(Index).ChildrenSize)
            AddToChildren(NewParentIndex, Index)
            If m_Nodes(Index).Expanded Then RootChildrenSize(NewParentIndex, m_Nodes(Index).ChildrenSize)
            ' AddToChildren fixed only this node's Level, so descendants are renumbered
            ' recursively.
            If m_Nodes(Index).ChildCount > 0 Then
                SetChildrenLevels(Index)
            End If
            FindMaxLevel()
        End If
    End Sub

    ''' <summary>
    ''' Appends Index as the last child of ParentIndex, sets its parent links and Level, and grows
    ''' the Children array by m_ChildrenOverhead when full. Only the node's own Size is added up the
    ''' chain; callers that move a subtree add its ChildrenSize themselves.
    ''' </summary>
    Private Sub AddToChildren(ByVal ParentIndex As Integer, ByVal Index As Integer)
        Dim NewSubIndex As Integer
        Dim CurrentChildrenUpperBound As Integer

        m_Nodes(Index).ParentIndex = ParentIndex
        NewSubIndex = m_Nodes(ParentIndex).ChildCount
        CurrentChildrenUpperBound = m_Nodes(ParentIndex).Children.GetUpperBound(0)
        If CurrentChildrenUpperBound < NewSubIndex Then
            ReDim Preserve m_Nodes(ParentIndex).Children(CurrentChildrenUpperBound + m_ChildrenOverhead)
        End If
        m_Nodes(ParentIndex).Children(NewSubIndex) = Index
        m_Nodes(Index).ParentChildIndex = NewSubIndex
        m_Nodes(ParentIndex).ChildCount += 1
        m_Nodes(Index).Level = m_Nodes(ParentIndex).Level + 1
        If m_TG.DrawingStyle = TreeGrid.DrawingStyleTypes.OutlookBigIcons AndAlso m_Nodes(Index).Level = 1 Then
            m_Nodes(Index).Size = m_DefaultOutlookBigIconsHeaderSize
        End If
        RootChildrenSize(ParentIndex, m_Nodes(Index).Size)

        ' Only raises the maximum; lowering it needs FindMaxLevel.
        m_MaxLevel = System.Math.Max(m_MaxLevel, m_Nodes(Index).Level)
    End Sub

    ''' <summary>
    ''' Depth-first recursion that sets each descendant's Level to its parent's plus one. It never
    ''' touches ChildrenSize or m_MaxLevel.
    ''' </summary>
    Private Sub SetChildrenLevels(ByVal Index As Integer)
        Dim SubIndex As Integer
        Dim NewLevel As Integer
        NewLevel = m_Nodes(Index).Level + 1
        For SubIndex = 0 To m_Nodes(Index).ChildCount - 1
            m_Nodes(m_Nodes(Index).Children(SubIndex)).Level = NewLevel
            If m_Nodes(m_Nodes(Index).Children(SubIndex)).ChildCount > 0 Then
                SetChildrenLevels(m_Nodes(Index).Children(SubIndex))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Unknown keys resolve to index 0 through CInt.
    ''' </summary>
    Friend Sub SetNewNext(ByVal Key As String, ByVal NextKey As String)
        SetNewNext(CInt(m_Keys(Key)), CInt(m_Keys(NextKey)))
    End Sub

    ''' <summary>
    ''' Moves NextIndex and its subtree so it sits immediately after Index under Index's parent.
    ''' Index's parent and position are read only after the Cut. So if both nodes share a parent and
    ''' NextIndex came first, the shifted position is used.
    ''' </summary>
    Friend Sub SetNewNext(ByVal Index As Integer, ByVal NextIndex As Integer)
        Dim OldLevel As Integer
        Dim ParentIndex As Integer
        Dim ParentChildIndex As Integer
        Dim NewChildren() As Integer
        Dim SubIndex As Integer

        If Index = NextIndex Then Throw New ArgumentException
        Cut(NextIndex)
        If m_Nodes(NextIndex).Expanded Then RootChildrenSize(m_Nodes(NextIndex).ParentIndex, -m_Nodes(NextIndex).ChildrenSize)
        OldLevel = m_Nodes(NextIndex).Level
        ParentIndex = m_Nodes(Index).ParentIndex
        ParentChildIndex = m_Nodes(Index).ParentChildIndex
        ' When Index is the last child this is a plain append. Otherwise a new array one slot
        ' longer is built, with a gap just after Index's position.
        If ParentChildIndex = m_Nodes(ParentIndex).ChildCount - 1 Then
            AddToChildren(ParentIndex, NextIndex)
        Else
            m_Nodes(NextIndex).ParentIndex = ParentIndex
            ReDim NewChildren(m_Nodes(ParentIndex).Children.GetUpperBound(0) + 1)
            Array.Copy(m_Nodes(ParentIndex).Children, 0, NewChildren, 0, ParentChildIndex + 1)
            ' Example: after cutting 7 the children are [3,5,9]; moving 7 after 3 (position 0)
            ' gives [3,_,5,9]. The loop renumbers 5 to 2 and 9 to 3, then 7 fills position 1.
            Array.Copy(m_Nodes(ParentIndex).Children, ParentChildIndex + 1, NewChildren, ParentChildIndex + 2, NewChildren.GetUpperBound(0) - ParentChildIndex - 1)
            For SubIndex = ParentChildIndex + 2 To m_Nodes(ParentIndex).ChildCount
                m_Nodes(NewChildren(SubIndex)).ParentChildIndex = SubIndex
            Next
            NewChildren(ParentChildIndex + 1) = NextIndex
            m_Nodes(NextIndex).ParentChildIndex = ParentChildIndex + 1
            m_Nodes(ParentIndex).Children = NewChildren
            m_Nodes(ParentIndex).ChildCount += 1
            m_Nodes(NextIndex).Level = m_Nodes(ParentIndex).Level + 1
            If m_TG.DrawingStyle = TreeGrid.DrawingStyleTypes.OutlookBigIcons AndAlso m_Nodes(NextIndex).Level = 1 Then
                m_Nodes(NextIndex).Size = m_DefaultOutlookBigIconsHeaderSize
            End If
            RootChildrenSize(ParentIndex, m_Nodes(NextIndex).Size)

            m_MaxLevel = System.Math.Max(m_MaxLevel, m_Nodes(NextIndex).Level)
        End If
        ' Runs for both branches, adding the subtree total once the node hangs under its new
        ' parent.
        If m_Nodes(NextIndex).Expanded Then RootChildrenSize(ParentIndex, m_Nodes(NextIndex).ChildrenSize)
        ' Levels below change only if the move changed the node's depth.
        If OldLevel <> m_Nodes(NextIndex).Level Then
            SetChildrenLevels(NextIndex)
        End If
        FindMaxLevel()
    End Sub
#End Region

#Region "Count"
    ''' <summary>
    ''' Includes the root, so it is one more than the number of added rows.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Return m_NodeCount
        End Get
    End Property


    ''' <summary>
    ''' Sets the upper bound of m_Nodes to Value while keeping existing elements. Later AddNode
    ''' calls need no growth until Value + 1 slots are in use, and a smaller Value shortens the
    ''' array.
    ''' </summary>
    Public Sub SetExpectedCount(ByVal Value As Integer)
        ReDim Preserve m_Nodes(Value)
    End Sub
#End Region

#Region "Item"
    ''' <summary>
    ''' Tests whether the key exists; it does not fetch a node.
    ''' </summary>
    Public ReadOnly Property KeyExists(ByVal Key As String) As Boolean
        Get
            Return m_Keys.ContainsKey(Key)
        End Get
    End Property

    ''' <summary>
    ''' A missing key returns 0, the root, rather than failing, since CInt(Nothing) is 0.
    ''' </summary>
    Public Function GetIndexFromKey(ByVal Key As String) As Integer
        Return CInt(m_Keys(Key))
    End Function

    ''' <summary>
    ''' Returns a copy of the structure, so field assignments on the result do not reach the stored
    ''' node; the Set methods change stored nodes.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As Node
        Get
            Return m_Nodes(Index)
        End Get
    End Property

    ''' <summary>
    ''' A missing key yields the root through the same CInt conversion.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Key As String) As Node
        Get
            Return (Item(CInt(m_Keys(Key))))
        End Get
    End Property
#End Region

#Region "Set Linear"
    ''' <summary>
    ''' Replaces the whole tree with Count rows directly under the root, without keys. Each row is
    ''' expanded at level 1 with the default size, and its DataLink is set to its zero-based
    ''' position; the root's Children array is sized exactly. Example: Count 3 gives nodes 1 to 3
    ''' with DataLink 0 to 2, a node count of 4 and a root ChildrenSize of 3 times the default size.
    ''' </summary>
    Public Sub SetLinear(ByVal Count As Integer)
        Dim Index As Integer
        ReDim m_Nodes(Count)
        m_NodeCount = Count + 1
        m_Keys = New Hashtable
        m_Keys.Add("", 0)
        ReDim m_Nodes(0).Children(Count - 1)
        m_Nodes(0).ChildCount = Count
        m_Nodes(0).Nodes = Me
        m_Nodes(0).Size = m_DefaultSize
        m_Nodes(0).ChildrenSize = Count * m_DefaultSize
        m_Nodes(0).DataLink = -1
        m_Nodes(0).ParentIndex = -1
        m_Nodes(0).Expanded = True
        m_Nodes(0).Index = 0
        For Index = 1 To Count
            m_Nodes(Index).ParentChildIndex = Index - 1
            m_Nodes(Index).DataLink = Index - 1
            m_Nodes(Index).Nodes = Me
            m_Nodes(Index).Size = m_DefaultSize
            m_Nodes(Index).Expanded = True
            m_Nodes(Index).Level = 1
            m_Nodes(Index).Index = Index
            m_Nodes(0).Children(Index - 1) = Index
        Next
        m_MaxLevel = 1
    End Sub
#End Region

#Region "Expand, Collapse"
    Public Sub SetExpanded(ByVal Key As String, ByVal Value As Boolean)
        SetExpanded(CInt(m_Keys(Key)), Value)
    End Sub

    ''' <summary>
    ''' Changing the flag moves the node's stored ChildrenSize onto or off its ancestors' totals.
    ''' The node keeps its own total, so a later expand adds it back in one step. Setting the
    ''' current value does nothing, which keeps the totals from being counted twice.
    ''' </summary>
    Public Sub SetExpanded(ByVal Index As Integer, ByVal Value As Boolean)
        If Value <> m_Nodes(Index).Expanded Then
            m_Nodes(Index).Expanded = Value
            If Value Then
                RootChildrenSize(m_Nodes(Index).ParentIndex, m_Nodes(Index).ChildrenSize)
            Else
                RootChildrenSize(m_Nodes(Index).ParentIndex, -m_Nodes(Index).ChildrenSize)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Passing Nothing as StartIndex gives 0, so this walk starts at the root row itself rather
    ''' than at its first child.
    ''' </summary>
    Friend Function FindTop(ByVal Value As Integer, ByRef Offset As Integer, ByVal DrawParentOverChildren As Boolean) As Integer
        Try
            Return FindTopOld(Value, Offset, Nothing, DrawParentOverChildren)
        Catch e As System.IndexOutOfRangeException
            Offset = 0
            If m_Nodes(0).ChildCount > 0 Then
                ' this is most probalbly not a proper fix but will make the user happier
                Return m_Nodes(0).Children(0)
            End If
        End Try
    End Function

    ''' <summary>
    ''' A StartIndex below 0 starts at the first top-level row. When the root has no children, the
    ''' catch branch reaches no Return and 0 comes back.
    ''' </summary>
    Public Function FindTop(ByVal Value As Integer, ByRef Offset As Integer, Optional ByVal StartIndex As Integer = -1) As Integer
        Try
            Return FindTopOld(Value, Offset, StartIndex)
        Catch e As System.IndexOutOfRangeException
            Offset = 0
            If m_Nodes(0).ChildCount > 0 Then
                ' this is most probalbly not a proper fix but will make the user happier
                Return m_Nodes(0).Children(0)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Walks visible rows in pre-order from StartIndex, or from the first top-level row, adding
    ''' each passed row's Size to Top until it reaches the row that contains Value. Offset returns
    ''' how far Value lies into that row, and -1 is returned if Value is past the last visible row.
    ''' With DrawParentOverChildren, the ChildrenSize of each row reached is added to the threshold
    ''' but not to Top.
    ''' </summary>
    Private Function FindTopOld(ByVal Value As Integer, ByRef Offset As Integer, Optional ByVal StartIndex As Integer = -1, Optional ByVal DrawParentOverChildren As Boolean = False) As Integer
        Dim ToReturn As Integer = StartIndex
        If StartIndex < 0 Then
            ToReturn = m_Nodes(0).Children(0)
        End If
        Dim Top As Integer = 0
        Dim Down As Integer = 0
        If DrawParentOverChildren Then
            Down = m_Nodes(ToReturn).ChildrenSize
        End If
        ' Example: with rows of size 20, 20 and 20 and Value 45, the first two rows are passed
        ' (Top 40). The next threshold, 60, exceeds 45, so the third row is returned with Offset
        ' 5.
        While (Top + Down + m_Nodes(ToReturn).Size <= Value) AndAlso (ToReturn >= 0)
            Dim PassedSize As Integer = m_Nodes(ToReturn).Size
            ToReturn = m_Nodes(ToReturn).NextHierarchal(True)
            ' Exits before Top is increased, so Offset stays measured from the top of the last
            ' visible row.
            If ToReturn < 0 Then Exit While
            Top += PassedSize
            If DrawParentOverChildren Then Down += m_Nodes(ToReturn).ChildrenSize
        End While
        Offset = Value - Top
        Return ToReturn
    End Function
#End Region

#Region "Sort"
    ''' <summary>
    ''' Sorts children in place, starting at the root and visiting nodes in pre-order down to level
    ''' MaxLevel, so rows down to level MaxLevel + 1 are reordered. Example: with MaxLevel 1 the
    ''' root's children are sorted and each of them sorts its own children, but the walk does not go
    ''' below level 1. Only m_LevelSortDescs is grown here, so m_LevelDataTypes must already cover
    ''' every sorted level.
    ''' </summary>
    Public Sub Sort(ByVal MaxLevel As Integer)
        If m_LevelSortDescs.GetUpperBound(0) < MaxLevel Then ReDim Preserve m_LevelSortDescs(MaxLevel)
        Dim Index As Integer = 0
        While Index >= 0
            m_Nodes(Index).SortChildren()
            Index = SortGetNext(Index, MaxLevel)
        End While
    End Sub

    ''' <summary>
    ''' Takes the same pre-order step as NextHierarchal, but it ignores Expanded and does not
    ''' descend into nodes whose Level is MaxLevel or more. Returns -1 once the walk climbs back to
    ''' the root.
    ''' </summary>
    Private Function SortGetNext(ByVal Index As Integer, ByVal MaxLevel As Integer) As Integer
        Dim tmpParentIndex As Integer
        Dim tmpParentChildIndex As Integer

        If m_Nodes(Index).ChildCount > 0 AndAlso m_Nodes(Index).Level < MaxLevel Then
            Return m_Nodes(Index).Children(0)
        ElseIf m_Nodes(Index).ParentIndex > -1 AndAlso m_Nodes(m_Nodes(Index).ParentIndex).ChildCount - 1 > m_Nodes(Index).ParentChildIndex Then
            Return m_Nodes(m_Nodes(Index).ParentIndex).Children(m_Nodes(Index).ParentChildIndex + 1)
        Else
            tmpParentIndex = m_Nodes(Index).ParentIndex
            If tmpParentIndex < 0 Then
                Return -1
            Else
                tmpParentChildIndex = m_Nodes(tmpParentIndex).Children(m_Nodes(Index).ParentChildIndex)
                ' Climbs parent and node pairs as in NextHierarchal until an ancestor has a next
                ' sibling or the root is reached.
                While tmpParentIndex >= 0 AndAlso (m_Nodes(tmpParentIndex).ChildCount - 1) <= m_Nodes(tmpParentChildIndex).ParentChildIndex AndAlso tmpParentChildIndex > 0
                    tmpParentIndex = m_Nodes(tmpParentIndex).ParentIndex
                    tmpParentChildIndex = m_Nodes(tmpParentChildIndex).ParentIndex
                End While
                If tmpParentChildIndex > 0 Then
                    Return m_Nodes(tmpParentIndex).Children(m_Nodes(tmpParentChildIndex).ParentChildIndex + 1)
                Else
                    Return -1
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' x and y are boxed node indices from one Children array, so they are siblings and x's level
    ''' selects both data type and direction. For each side, OriginSortKey is used when it converts
    ''' to a non-empty string, otherwise SortKey. A value that fails conversion counts as the type's
    ''' default: an empty string, False, 0 or Date(0). Descending order swaps the operands, and
    ''' types with no Case return 0, treating the nodes as equal.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Select Case m_LevelDataTypes(m_Nodes(CInt(x)).Level - 1)
            ' tDate values match this first Case, so they are compared as text, ignoring case.
            Case OblaTec.BW2Global.DataTypeEnum.tDate, OblaTec.BW2Global.DataTypeEnum.tString, OblaTec.BW2Global.DataTypeEnum.tString
                Dim sx As String
                Dim sy As String
                Try
                    If CStr(m_Nodes(CInt(x)).OriginSortKey) <> "" Then
                        sx = CStr(m_Nodes(CInt(x)).OriginSortKey)
                    Else
                        sx = CStr(m_Nodes(CInt(x)).SortKey)
                    End If
                Catch
                    sx = ""
                End Try
                Try
                    If CStr(m_Nodes(CInt(y)).OriginSortKey) <> "" Then
                        sy = CStr(m_Nodes(CInt(y)).OriginSortKey)
                    Else
                        sy = CStr(m_Nodes(CInt(y)).SortKey)
                    End If
                Catch
                    sy = ""
                End Try
                ' Example: keys "b" and "A" in ascending order give a positive result, since the
                ' comparison ignores case; with the level's descending flag the sign flips.
                If m_LevelSortDescs(m_Nodes(CInt(x)).Level - 1) Then
                    Return String.Compare(sy, sx, True)
                Else
                    Return String.Compare(sx, sy, True)
                End If
            Case OblaTec.BW2Global.DataTypeEnum.tBoolean
                Dim ix As Boolean
                Dim iy As Boolean
                Try
                    If CStr(m_Nodes(CInt(x)).OriginSortKey) <> "" Then
                        ix = CBool(m_Nodes(CInt(x)).OriginSortKey)
                    Else
                        ix = CBool(m_Nodes(CInt(x)).SortKey)
                    End If
                Catch
                    ix = False
                End Try
                Try
                    If CStr(m_Nodes(CInt(y)).OriginSortKey) <> "" Then
                        iy = CBool(m_Nodes(CInt(y)).OriginSortKey)
                    Else
                        iy = CBool(m_Nodes(CInt(y)).SortKey)
                    End If
                Catch
                    iy = False
                End Try
                If m_LevelSortDescs(m_Nodes(CInt(x)).Level - 1) Then
                    ' Under Comparer.Default, False orders before True.
                    Return Comparer.Default.Compare(iy, ix)
                Else
                    Return Comparer.Default.Compare(ix, iy)
                End If
            Case OblaTec.BW2Global.DataTypeEnum.tLong
                Dim ix As Long
                Dim iy As Long
                Try
                    If CStr(m_Nodes(CInt(x)).OriginSortKey) <> "" Then
                        ix = CLng(m_Nodes(CInt(x)).OriginSortKey)
                    Else
                        ix = CLng(m_Nodes(CInt(x)).SortKey)
                    End If
                Catch
                    ix = 0
                End Try
                Try
                    If CStr(m_Nodes(CInt(y)).OriginSortKey) <> "" Then
                        iy = CLng(m_Nodes(CInt(y)).OriginSortKey)
                    Else
                        iy = CLng(m_Nodes(CInt(y)).SortKey)
                    End If
                Catch
                    iy = 0
                End Try
                If m_LevelSortDescs(m_Nodes(CInt(x)).Level - 1) Then
                    Return Comparer.Default.Compare(iy, ix)
                Else
                    Return Comparer.Default.Compare(ix, iy)
                End If
            Case OblaTec.BW2Global.DataTypeEnum.tByte
                Dim ix As Byte
                Dim iy As Byte
                Try
                    If CStr(m_Nodes(CInt(x)).OriginSortKey) <> "" Then
                        ix = CByte(m_Nodes(CInt(x)).OriginSortKey)
                    Else
                        ix = CByte(m_Nodes(CInt(x)).SortKey)
                    End If
                Catch
                    ix = 0
                End Try
                Try
                    If CStr(m_Nodes(CInt(y)).OriginSortKey) <> "" Then
                        iy = CByte(m_Nodes(CInt(y)).OriginSortKey)
                    Else
                        iy = CByte(m_Nodes(CInt(y)).SortKey)
                    End If
                Catch
                    iy = 0
                End Try
                If m_LevelSortDescs(m_Nodes(CInt(x)).Level - 1) Then
                    Return Comparer.Default.Compare(iy, ix)
                Else
                    Return Comparer.Default.Compare(ix, iy)
                End If
            Case OblaTec.BW2Global.DataTypeEnum.tShort
                Dim ix As Short
                Dim iy As Short
                Try
                    If CStr(m_Nodes(CInt(x)).OriginSortKey) <> "" Then
                        ix = CShort(m_Nodes(CInt(x)).OriginSortKey)
                    Else
                        ix = CShort(m_Nodes(CInt(x)).SortKey)
                    End If
                Catch
                    ix = 0
                End Try
                Try
                    If CStr(m_Nodes(CInt(y)).OriginSortKey) <> "" Then
                        iy = CShort(m_Nodes(CInt(y)).OriginSortKey)
                    Else
                        iy = CShort(m_Nodes(CInt(y)).SortKey)
                    End If
                Catch
                    iy = 0
                End Try
                If m_LevelSortDescs(m_Nodes(CInt(x)).Level - 1) Then
                    Return Comparer.Default.Compare(iy, ix)
                Else
                    Return Comparer.Default.Compare(ix, iy)
                End If
            Case OblaTec.BW2Global.DataTypeEnum.tInteger
                Dim ix As Integer
                Dim iy As Integer
                Try
                    If CStr(m_Nodes(CInt(x)).OriginSortKey) <> "" Then
                        ix = CInt(m_Nodes(CInt(x)).OriginSortKey)
                    Else
                        ix = CInt(m_Nodes(CInt(x)).SortKey)
                    End If
                Catch
                    ix = 0
                End Try
                Try
                    If CStr(m_Nodes(CInt(y)).OriginSortKey) <> "" Then
                        iy = CInt(m_Nodes(CInt(y)).OriginSortKey)
                    Else
                        iy = CInt(m_Nodes(CInt(y)).SortKey)
                    End If
                Catch
                    iy = 0
                End Try
                If m_LevelSortDescs(m_Nodes(CInt(x)).Level - 1) Then
                    Return Comparer.Default.Compare(iy, ix)
                Else
                    Return Comparer.Default.Compare(ix, iy)
                End If
            Case OblaTec.BW2Global.DataTypeEnum.tDate
                Dim ix As Date
                Dim iy As Date
                Try
                    If CStr(m_Nodes(CInt(x)).OriginSortKey) <> "" Then
                        ix = CDate(m_Nodes(CInt(x)).OriginSortKey)
                    Else
                        ix = CDate(m_Nodes(CInt(x)).SortKey)
                    End If
                Catch
                    ix = New Date(0)
                End Try
                Try
                    If CStr(m_Nodes(CInt(y)).OriginSortKey) <> "" Then
                        iy = CDate(m_Nodes(CInt(y)).OriginSortKey)
                    Else
                        iy = CDate(m_Nodes(CInt(y)).SortKey)
                    End If
                Catch
                    iy = New Date(0)
                End Try
                If m_LevelSortDescs(m_Nodes(CInt(x)).Level - 1) Then
                    Return Date.Compare(iy, ix)
                Else
                    Return Date.Compare(ix, iy)
                End If
            Case OblaTec.BW2Global.DataTypeEnum.tDecimal
                Dim ix As Decimal
                Dim iy As Decimal
                Try
                    If CStr(m_Nodes(CInt(x)).OriginSortKey) <> "" Then
                        ix = CDec(m_Nodes(CInt(x)).OriginSortKey)
                    Else
                        ix = CDec(m_Nodes(CInt(x)).SortKey)
                    End If
                Catch
                    ix = 0
                End Try
                Try
                    If CStr(m_Nodes(CInt(y)).OriginSortKey) <> "" Then
                        iy = CDec(m_Nodes(CInt(y)).OriginSortKey)
                    Else
                        iy = CDec(m_Nodes(CInt(y)).SortKey)
                    End If
                Catch
                    iy = 0
                End Try
                If m_LevelSortDescs(m_Nodes(CInt(x)).Level - 1) Then
                    Return Decimal.Compare(iy, ix)
                Else
                    Return Decimal.Compare(ix, iy)
                End If
            Case OblaTec.BW2Global.DataTypeEnum.tDouble
                Dim ix As Double
                Dim iy As Double
                Try
                    If CStr(m_Nodes(CInt(x)).OriginSortKey) <> "" Then
                        ix = CDbl(m_Nodes(CInt(x)).OriginSortKey)
                    Else
                        ix = CDbl(m_Nodes(CInt(x)).SortKey)
                    End If
                Catch
                    ix = 0
                End Try
                Try
                    If CStr(m_Nodes(CInt(y)).OriginSortKey) <> "" Then
                        iy = CDbl(m_Nodes(CInt(y)).OriginSortKey)
                    Else
                        iy = CDbl(m_Nodes(CInt(y)).SortKey)
                    End If
                Catch
                    iy = 0
                End Try
                If m_LevelSortDescs(m_Nodes(CInt(x)).Level - 1) Then
                    Return Comparer.Default.Compare(iy, ix)
                Else
                    Return Comparer.Default.Compare(ix, iy)
                End If
        End Select
    End Function

#End Region

    ''' <summary>
    ''' Flips direction by reversing the children arrays of every node at Level instead of
    ''' re-sorting, so it relies on them already being in sorted order. Nothing happens if the flag
    ''' already equals Value. Level indexes m_LevelSortDescs as the parents' level, the same way
    ''' Compare does.
    ''' </summary>
    Public Sub SetSortDesc(ByVal Level As Integer, ByVal Value As Boolean)
        If m_LevelSortDescs(Level) <> Value Then
            Dim Index As Integer
            Index = 0
            m_LevelSortDescs(Level) = Value
            While Index >= 0
                If m_Nodes(Index).Level = Level Then
                    Dim ChildIndex As Integer
                    ' Example: children [4,2,9] become [9,2,4] with ParentChildIndex values 0, 1
                    ' and 2. The new array has exactly ChildCount slots.
                    Dim Children(m_Nodes(Index).ChildCount - 1) As Integer
                    For ChildIndex = 0 To m_Nodes(Index).ChildCount - 1
                        Children(m_Nodes(Index).ChildCount - 1 - ChildIndex) = m_Nodes(Index).Children(ChildIndex)
                        m_Nodes(m_Nodes(Index).Children(ChildIndex)).ParentChildIndex = m_Nodes(Index).ChildCount - 1 - ChildIndex
                    Next
                    m_Nodes(Index).Children = Children
                End If
                ' Using Level as the depth cap reaches every node at Level without visiting deeper
                ' ones.
                Index = SortGetNext(Index, Level)
            End While
        End If
    End Sub

    ''' <summary>
    ''' Takes the old Size off the parent's chain, stores the new one and adds it back, so ancestor
    ''' totals follow. For level-1 rows in OutlookBigIcons style, NewSize is ignored and the header
    ''' size is kept.
    ''' </summary>
    Friend Sub SetSize(ByVal Index As Integer, ByVal NewSize As Integer)
        RootChildrenSize(m_Nodes(Index).ParentIndex, -(m_Nodes(Index).Size))
        If m_TG.DrawingStyle = TreeGrid.DrawingStyleTypes.OutlookBigIcons AndAlso m_Nodes(Index).Level = 1 Then
            m_Nodes(Index).Size = m_DefaultOutlookBigIconsHeaderSize
        Else
            m_Nodes(Index).Size = NewSize
        End If
        RootChildrenSize(m_Nodes(Index).ParentIndex, m_Nodes(Index).Size)
    End Sub

    ''' <summary>
    ''' Adds Value to the ChildrenSize of FromIndex and keeps climbing only through expanded nodes,
    ''' so a collapsed node absorbs the change without passing it up. A negative FromIndex, the
    ''' root's parent, does nothing. Example: adding a 20-high child under a collapsed node A below
    ''' the root raises A's total by 20 and leaves the root unchanged until SetExpanded opens A.
    ''' </summary>
    Private Sub RootChildrenSize(ByVal FromIndex As Integer, ByVal Value As Integer)
        Dim tmpIndex As Integer
        tmpIndex = FromIndex
        While tmpIndex >= 0
            m_Nodes(tmpIndex).ChildrenSize += Value
            If m_Nodes(tmpIndex).Expanded Then
                tmpIndex = m_Nodes(tmpIndex).ParentIndex
            Else
                Exit While
            End If

        End While
    End Sub

    ''' <summary>
    ''' Full scan of the slots in use, needed after removals and moves because AddToChildren can
    ''' only raise the maximum.
    ''' </summary>
    Private Sub FindMaxLevel()
        Dim Index As Integer
        m_MaxLevel = 0
        For Index = 0 To m_NodeCount - 1
            If m_Nodes(Index).Level > m_MaxLevel Then m_MaxLevel = m_Nodes(Index).Level
        Next
    End Sub

    Public ReadOnly Property MaxLevel() As Integer
        Get
            Return m_MaxLevel
        End Get
    End Property

    ''' <summary>
    ''' Changes only the size used for later nodes and by ResetSize; existing rows keep theirs until
    ''' ResetSize runs.
    ''' </summary>
    Friend Sub SetHeight(ByVal Height As Integer)
        m_DefaultSize = Height
    End Sub

    ''' <summary>
    ''' Stores a per-column value only on nodes that have children, creating the table on first use
    ''' and overwriting an existing entry. With on the array element makes the new table persist on
    ''' the stored node. Any exception, such as one from a bad NodeIndex, is swallowed.
    ''' </summary>
    Friend Sub SetLocalValue(ByVal NodeIndex As Integer, ByVal ColumnIndex As Integer, ByVal Value As Object)
        Try
            With m_Nodes(NodeIndex)
                If .ChildCount > 0 Then
                    If .LocalValue Is Nothing Then .LocalValue = New Hashtable
                    If .LocalValue.ContainsKey(ColumnIndex) Then
                        .LocalValue(ColumnIndex) = Value
                    Else
                        .LocalValue.Add(ColumnIndex, Value)
                    End If
                End If
            End With
        Catch ex As Exception
        End Try
    End Sub

End Class
End Namespace
