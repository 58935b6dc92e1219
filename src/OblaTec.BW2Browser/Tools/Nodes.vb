' Keeps a string-keyed tree in one growable array of Node slots, where slot 0 is the root,
' registered under the key "", and every link field holds a slot index with 0 meaning none. Add
' places a node either at the end of its parent's sibling chain, by SortKey through a per-parent
' binary search tree when the parent is Sorted, or before or after a reference sibling. Remove and
' RemoveChildren unlink nodes, mark their slots with ParentNode -2 and push them on a free stack
' that AddNode pops first. Option Compare Text makes the SortKey comparisons in InsertSorted
' case-insensitive, matching the case-insensitive key dictionary.
Option Compare Text

Namespace Tools

    Public Class Nodes

        ''' <summary>
        ''' Growth step for m_Nodes: Clear allocates this many slots (upper bound 9), and AddNode
        ''' adds this many more whenever the next slot index passes the upper bound.
        ''' </summary>
        Private m_Overhead As Integer = 10


        ''' <summary>
        ''' Slot 0 is the root and is never anyone's child, which is why 0 can mean "no node" in
        ''' FirstChild, NextNode, Smaller, Bigger and LastEqual.
        ''' </summary>
        Private m_Nodes(9) As Node

        ''' <summary>
        ''' Highest slot index ever handed out, not the number of live nodes: freed slots stay
        ''' counted, so live nodes are m_NodeCount minus m_FreeNodeCount.
        ''' </summary>
        Private m_NodeCount As Integer

        ''' <summary>
        ''' Maps each key to its slot; the InvariantCultureIgnoreCase comparer makes "Abc" and "ABC"
        ''' the same key for every lookup and duplicate check.
        ''' </summary>
        Private m_Keys As IDictionary(Of String, Integer)

        ''' <summary>
        ''' Stack of freed slot indices; only the first m_FreeNodeCount entries are valid, and the
        ''' array may be longer.
        ''' </summary>
        Private m_FreeNodes As Integer() = {}
        Private m_FreeNodeCount As Integer

        ''' <summary>
        ''' Deepest Level among live nodes; the root is level 0, so top-level nodes are level 1.
        ''' </summary>
        Private m_MaxLevel As Integer

        Public Sub New()
            m_Keys = New Dictionary(Of String, Integer)(StringComparer.InvariantCultureIgnoreCase)
            Clear()
        End Sub

        ''' <summary>
        ''' Resets to a tree holding only the root, dropping all keys and freed slots.
        ''' </summary>
        Public Sub Clear()

            ' ReDim without Preserve replaces every slot with a default value, so the root's links
            ' all start at 0.
            ReDim m_Nodes(m_Overhead - 1)
            m_Keys.Clear()

            m_Nodes(0).ParentNode = -1
            m_Nodes(0).Level = 0

            m_NodeCount = 0
            ' An upper bound of -1 gives an empty array, so the first AddToFreeNodes call always
            ' grows it.
            ReDim m_FreeNodes(-1)
            m_FreeNodeCount = 0
            m_MaxLevel = 0

            ' Registers the root under "" (m_NodeCount is 0 here), so Add with Parent Nothing or
            ' "" attaches at top level.
            m_Keys.Add("", m_NodeCount)

        End Sub


        ''' <summary>
        ''' Includes freed slots; see m_NodeCount.
        ''' </summary>
        Public ReadOnly Property Count() As Integer
            Get
                Return m_NodeCount
            End Get
        End Property

        Public ReadOnly Property FreeNodeCount() As Integer
            Get
                Return m_FreeNodeCount
            End Get
        End Property

        ''' <summary>
        ''' Pops the most recently freed slot if there is one; otherwise takes slot m_NodeCount + 1,
        ''' growing the array first. Example: after Clear the upper bound is 9, so the tenth new
        ''' slot makes m_NodeCount 10 and the array grows to upper bound 19. The slot is reset to a
        ''' new Node, so a reused slot keeps no stale links, key or data.
        ''' </summary>
        Private Function AddNode() As Integer

            Dim l As Integer

            If m_FreeNodeCount > 0 Then
                l = m_FreeNodes(m_FreeNodeCount - 1)
                m_FreeNodeCount -= 1
            Else
                m_NodeCount += 1
                If m_Nodes.GetUpperBound(0) < m_NodeCount Then
                    ReDim Preserve m_Nodes(m_Nodes.GetUpperBound(0) + m_Overhead)
                End If
                l = m_NodeCount
            End If

            m_Nodes(l) = New Node
            m_Nodes(l).Expanded = True

            Return l

        End Function

        ''' <summary>
        ''' Sorted and SortDesc on the new node govern how its own children will be placed later;
        ''' its SortKey positions it among its siblings only if the parent is Sorted.
        ''' </summary>
        Public Sub Add(ByVal Key As String, ByVal Parent As String, Optional ByVal ObjectData As Object = Nothing, Optional ByVal Sorted As Boolean = False, Optional ByVal SortKey As String = "", Optional ByVal SortDesc As Boolean = False)

            Dim NewIndex As Integer
            Dim ParentIndex As Integer

            If Parent Is Nothing Then
                Parent = ""
            End If

            ' Both checks run before AddNode, so a rejected call allocates no slot.
            If m_Keys.ContainsKey(Key) Then
                Throw New ArgumentException("the Key " & Key & " already exists !")
            End If

            If Not m_Keys.ContainsKey(Parent) Then
                Throw New ArgumentException("the Parentkey doesn't exist ! " & Parent)
            End If

            NewIndex = AddNode()
            ParentIndex = m_Keys(Parent)

            m_Nodes(NewIndex).Key = Key
            m_Keys.Add(Key, NewIndex)

            m_Nodes(NewIndex).Data = ObjectData

            m_Nodes(NewIndex).Sorted = Sorted
            m_Nodes(NewIndex).SortKey = SortKey
            m_Nodes(NewIndex).SortDesc = SortDesc

            ' Level is the parent's plus one; MaxLevel can only rise here and is recomputed
            ' downward only by the removal methods.
            m_Nodes(NewIndex).Level = m_Nodes(ParentIndex).Level + 1
            If m_Nodes(NewIndex).Level > m_MaxLevel Then
                m_MaxLevel = m_Nodes(NewIndex).Level
            End If

            m_Nodes(NewIndex).ParentNode = ParentIndex

            ' On a sorted parent, ChildCount is raised inside InsertSorted.
            ' A sorted parent places the child by SortKey. Otherwise the child is appended at the
            ' end of the sibling chain.
            If m_Nodes(ParentIndex).Sorted Then
                InsertSorted(ParentIndex, NewIndex)
            Else
                m_Nodes(ParentIndex).ChildCount += 1
                ' A FirstChild of 0 means the chain is empty, since slot 0 is never a child.
                If m_Nodes(ParentIndex).FirstChild = 0 Then
                    m_Nodes(ParentIndex).FirstChild = NewIndex
                    m_Nodes(ParentIndex).LastChild = NewIndex
                Else
                    ' Appending through LastChild avoids walking the chain.
                    m_Nodes(m_Nodes(ParentIndex).LastChild).NextNode = NewIndex
                    m_Nodes(ParentIndex).LastChild = NewIndex
                End If
            End If
        End Sub


        ''' <summary>
        ''' Places Index among its siblings using a binary search tree rooted at the parent's
        ''' FirstSortIndex: the walk goes through Smaller or Bigger links until it reaches an empty
        ''' one, attaches Index there, and splices it into the sibling chain next to the node it
        ''' hangs from. Example, ascending: "b" becomes the tree root; "a" goes to b.Smaller and
        ''' before b; "c" goes to b.Bigger and after b, giving a, b, c. InsertBefore and InsertAfter
        ''' raise ChildCount and set ParentNode.
        ''' </summary>
        Private Sub InsertSorted(ByVal ParentIndex As Integer, ByVal Index As Integer)

            ' First child: it becomes the tree root and the whole chain; ChildCount is raised here
            ' because neither splice helper is used.
            If m_Nodes(ParentIndex).FirstChild = 0 Then
                m_Nodes(ParentIndex).ChildCount += 1
                m_Nodes(ParentIndex).FirstSortIndex = Index
                m_Nodes(ParentIndex).FirstChild = Index
                m_Nodes(ParentIndex).LastChild = Index
            Else
                Dim CEntry As Integer 'current node
                ' The walk stops when i is set to 0, which happens exactly when Index has been
                ' linked somewhere.
                Dim i As Short 'If Smaller and i < 0, then go smaller next time, if bigger i > 0 then go bigger, if i <= 0 then LastEquals

                CEntry = m_Nodes(ParentIndex).FirstSortIndex

                Do
                    ' String comparison under Option Compare Text, so ordering ignores case.
                    If m_Nodes(CEntry).SortKey < m_Nodes(Index).SortKey Then 'go bigger
                        If m_Nodes(CEntry).Bigger = 0 Then
                            m_Nodes(CEntry).Bigger = Index
                            m_Nodes(Index).SortParent = CEntry
                            If m_Nodes(ParentIndex).SortDesc Then
                                InsertBefore(Index, ParentIndex, CEntry)
                            Else
                                ' A new bigger node goes after the whole group of keys equal to
                                ' CEntry, so it follows LastEqual when there is one; with SortDesc
                                ' the two sides are swapped.
                                InsertAfter(Index, ParentIndex, If(m_Nodes(CEntry).LastEqual > 0, m_Nodes(CEntry).LastEqual, CEntry))
                            End If
                            i = 0
                        Else
                            CEntry = m_Nodes(CEntry).Bigger
                            i = 1
                        End If
                    ElseIf m_Nodes(CEntry).SortKey > m_Nodes(Index).SortKey Then 'go smaller
                        If m_Nodes(CEntry).Smaller = 0 Then
                            m_Nodes(CEntry).Smaller = Index
                            m_Nodes(Index).SortParent = CEntry
                            If m_Nodes(ParentIndex).SortDesc Then
                                InsertAfter(Index, ParentIndex, If(m_Nodes(CEntry).LastEqual > 0, m_Nodes(CEntry).LastEqual, CEntry))
                            Else
                                InsertBefore(Index, ParentIndex, CEntry)
                            End If
                            i = 0
                        Else
                            CEntry = m_Nodes(CEntry).Smaller
                            i = -1
                        End If
                    ElseIf m_Nodes(CEntry).SortKey = m_Nodes(Index).SortKey Then
                        ' Equal keys never enter the tree; each one is chained after the newest
                        ' equal so equals keep insertion order, and LastEqual then points to it.
                        ' Example: adding a second "b" to a, b, c gives a, b, b2, c with
                        ' b.LastEqual = b2.
                        If m_Nodes(CEntry).LastEqual > 0 Then
                            InsertAfter(Index, ParentIndex, m_Nodes(CEntry).LastEqual)
                        Else
                            InsertAfter(Index, ParentIndex, CEntry)
                        End If
                        m_Nodes(CEntry).LastEqual = Index
                        i = 0
                    End If
                Loop Until i = 0
            End If

        End Sub

        ''' <summary>
        ''' Relinks the children of a sorted parent into a fresh search tree, keeping their order.
        ''' </summary>
        Private Sub RebuildSortTree(ByVal ParentIndex As Integer)
            ' The chain order is copied first because resetting the links below destroys the
            ' chain; InsertSorted then rebuilds both the tree and ChildCount.
            Dim d As New List(Of Integer)
            Dim i As Integer = m_Nodes(ParentIndex).FirstChild
            Do While i > 0
                d.Add(i)
                i = m_Nodes(i).NextNode
            Loop
            ' With FirstChild 0, the first reinsertion takes the empty-parent branch and becomes
            ' the new FirstSortIndex.
            m_Nodes(ParentIndex).FirstChild = 0
            m_Nodes(ParentIndex).LastChild = 0
            m_Nodes(ParentIndex).ChildCount = 0
            m_Nodes(ParentIndex).FirstSortIndex = 0
            For Each c As Integer In d
                m_Nodes(c).NextNode = 0
                m_Nodes(c).Smaller = 0
                m_Nodes(c).Bigger = 0
                m_Nodes(c).SortParent = 0
                m_Nodes(c).LastEqual = 0
                InsertSorted(ParentIndex, c)
            Next
        End Sub

        ''' <summary>
        ''' Switching Sorted is only allowed while the node has no children, because an unsorted
        ''' chain has no search tree; setting the same value is a no-op even with children.
        ''' </summary>
        Public Sub SetSorted(ByVal Index As Integer, ByVal NewValue As Boolean)
            If m_Nodes(Index).Sorted <> NewValue Then
                If m_Nodes(Index).FirstChild > 0 Then
                    Throw New ArgumentException("Got already children !")
                Else
                    'if no children, then only set
                    m_Nodes(Index).Sorted = NewValue
                End If
            End If
        End Sub

        ''' <summary>
        ''' Reverses the existing sibling chain in place, so A→B→C becomes C→B→A. The reversal
        ''' happens only when children exist and NewValue differs from the current value.
        ''' </summary>
        Public Sub SetSortedDesc(ByVal Index As Integer, ByVal NewValue As Boolean)
            ' The tree links are left untouched, because InsertSorted reads SortDesc on every
            ' insert and swaps before and after to match the reversed chain.
            Dim NIndex As Integer
            If m_Nodes(Index).FirstChild > 0 AndAlso m_Nodes(Index).SortDesc <> NewValue Then
                ' Sized from ChildCount, so ChildCount must equal the chain length here.
                Dim d(m_Nodes(Index).ChildCount - 1) As Integer
                Dim i As Integer

                NIndex = m_Nodes(Index).FirstChild
                Do Until NIndex = 0
                    d(i) = NIndex
                    NIndex = m_Nodes(NIndex).NextNode
                    i += 1
                Loop

                ' Example d = A, B, C: B.NextNode becomes A, C.NextNode becomes B, then A.NextNode
                ' becomes 0, and FirstChild and LastChild are swapped to C and A.
                For NIndex = 1 To i - 1
                    m_Nodes(d(NIndex)).NextNode = d(NIndex - 1)
                Next
                m_Nodes(d(0)).NextNode = 0

                NIndex = m_Nodes(Index).FirstChild
                m_Nodes(Index).FirstChild = m_Nodes(Index).LastChild
                m_Nodes(Index).LastChild = NIndex

                m_Nodes(Index).SortDesc = NewValue
            Else
                'if no children, then only set
                m_Nodes(Index).SortDesc = NewValue
            End If
        End Sub

        ''' <summary>
        ''' Inserts beside a reference sibling and is only allowed under an unsorted parent, because
        ''' a sorted chain must keep SortKey order.
        ''' </summary>
        Public Sub Add(ByVal Key As String, ByVal Parent As String, ByVal RefNode As String, ByVal Before As Boolean, Optional ByVal ObjectData As Object = Nothing)

            Dim NewIndex As Integer
            Dim ParentIndex As Integer

            If Parent Is Nothing Then
                Parent = ""
            End If

            If m_Keys.ContainsKey(Key) Then
                Throw New ArgumentException("the Key " & Key & " already exists !")
            End If

            If Not m_Keys.ContainsKey(Parent) Then
                Throw New ArgumentException("the Parentkey doesn't exist !")
            End If

            If Not m_Keys.ContainsKey(RefNode) Then
                Throw New ArgumentException("the Reference doesn't exist !")
            End If

            ' "" passes the ContainsKey check because it is the root's key, and the root is never
            ' in a sibling chain.
            If RefNode = "" Then
                Throw New ArgumentException("No Refnode '' !")
            End If

            If m_Nodes(m_Keys(Parent)).Sorted Then
                Throw New ArgumentException("couldn't add after if sorted !")
            End If

            ' Only the Before case is checked; InsertBefore walks Parent's chain until it reaches
            ' RefNode.
            If Before AndAlso m_Nodes(m_Keys(RefNode)).ParentNode <> m_Keys(Parent) Then
                Throw New ArgumentException("the Reference isn't a child of the Parent !")
            End If

            NewIndex = AddNode()
            ParentIndex = m_Keys(Parent)

            m_Nodes(NewIndex).Key = Key
            m_Keys.Add(Key, NewIndex)
            m_Nodes(NewIndex).Data = ObjectData
            m_Nodes(NewIndex).Level = m_Nodes(ParentIndex).Level + 1
            If m_Nodes(NewIndex).Level > m_MaxLevel Then
                m_MaxLevel = m_Nodes(NewIndex).Level
            End If


            ' The new node keeps the default Sorted and SortKey from its reset slot.
            If Before Then
                InsertBefore(NewIndex, ParentIndex, m_Keys(RefNode))
            Else
                InsertAfter(NewIndex, ParentIndex, m_Keys(RefNode))
            End If

        End Sub

        Public Sub Remove(ByVal Key As String)

            If Not m_Keys.ContainsKey(Key) Then
                Throw New ArgumentException("Key doesn't exist !")
            End If

            Remove(m_Keys(Key))
        End Sub

        ''' <summary>
        ''' Unlinks the node from its parent's chain, frees it and all its descendants, then
        ''' recomputes MaxLevel from the slots still live.
        ''' </summary>
        Public Sub Remove(ByVal Index As Integer)

            Dim p, i, j As Integer

            ' Index 0, the root, cannot be removed; freed slots inside the range are allowed and
            ' caught by the next check.
            If Index < 1 OrElse Index > m_NodeCount Then
                Throw New ArgumentException("index out of range !")
            End If
            ' ParentNode -2 marks a freed slot; returning early keeps the same slot from being
            ' pushed on the free stack twice.
            If m_Nodes(Index).ParentNode = -2 Then Exit Sub

            p = m_Nodes(Index).ParentNode

            If m_Nodes(p).FirstChild = Index Then
                m_Nodes(p).FirstChild = m_Nodes(Index).NextNode
                If m_Nodes(p).LastChild = Index Then
                    ' If Index was the only child, NextNode is 0, so LastChild becomes 0 as well.
                    m_Nodes(p).LastChild = m_Nodes(Index).NextNode
                End If
            Else
                i = m_Nodes(p).FirstChild
                ' Walks from the head to the predecessor, which requires Index to be in p's chain.
                Do While m_Nodes(i).NextNode <> Index
                    i = m_Nodes(i).NextNode
                Loop
                m_Nodes(i).NextNode = m_Nodes(Index).NextNode
                If m_Nodes(p).LastChild = Index Then
                    m_Nodes(p).LastChild = i
                End If
            End If

            m_Nodes(p).ChildCount -= 1
            ' The removed node may have been the tree root or held Smaller, Bigger or LastEqual
            ' links, so the whole tree is rebuilt from the remaining chain.
            If m_Nodes(p).Sorted Then RebuildSortTree(p)

            m_Keys.Remove(m_Nodes(Index).Key)

            m_Nodes(Index).ParentNode = -2

            ' Index is pushed before its descendants, so the next AddNode calls reuse the
            ' descendants' slots first.
            AddToFreeNodes(Index)
            ' The private overload reads Index's FirstChild, which is still intact because freeing
            ' only pushes the index.
            RemoveChildren(Index)

            ' Scans every slot from 0 to m_NodeCount, skipping freed ones (ParentNode -2); the
            ' root's -1 and level 0 keep j at least 0, so each removal costs time linear in the
            ' slot count.
            For i = 0 To m_NodeCount
                If m_Nodes(i).Level > j AndAlso m_Nodes(i).ParentNode >= -1 Then
                    j = m_Nodes(i).Level
                End If
            Next
            m_MaxLevel = j

        End Sub


        ''' <summary>
        ''' Pushes a freed slot, growing the array by 5 when full. Example: from the empty array
        ''' (upper bound -1), the first push grows it to upper bound 4.
        ''' </summary>
        Private Sub AddToFreeNodes(ByVal Index As Integer)
            m_FreeNodeCount += 1
            If m_FreeNodes.GetUpperBound(0) < m_FreeNodeCount - 1 Then
                ReDim Preserve m_FreeNodes(m_FreeNodes.GetUpperBound(0) + 5)
            End If
            m_FreeNodes(m_FreeNodeCount - 1) = Index
        End Sub

        ''' <summary>
        ''' Removes every descendant but keeps the node itself; the parent's chain fields are
        ''' cleared here because the private overload leaves them. FirstSortIndex is not reset, but
        ''' InsertSorted overwrites it whenever FirstChild is 0.
        ''' </summary>
        Public Sub RemoveChildren(ByVal Key As String)
            Dim l, i, j As Integer


            If Not m_Keys.ContainsKey(Key) Then
                Throw New ArgumentException("Key doesn't exist !")
            End If
            ' The key "" selects the root, which empties the tree without resetting m_NodeCount as
            ' Clear does.
            l = m_Keys(Key)

            RemoveChildren(l)
            m_Nodes(l).ChildCount = 0
            m_Nodes(l).FirstChild = 0
            m_Nodes(l).LastChild = 0

            For i = 0 To m_NodeCount
                If m_Nodes(i).Level > j AndAlso m_Nodes(i).ParentNode >= -1 Then
                    j = m_Nodes(i).Level
                End If
            Next
            m_MaxLevel = j

        End Sub

        ''' <summary>
        ''' Depth-first: each child's subtree is freed before the child itself. NextNode is read
        ''' after freeing, which works because a freed slot's contents stay intact until AddNode
        ''' reuses it.
        ''' </summary>
        Private Sub RemoveChildren(ByVal Parent As Integer)

            Dim l As Integer

            l = m_Nodes(Parent).FirstChild
            Do While l > 0
                RemoveChildren(l)
                m_Keys.Remove(m_Nodes(l).Key)
                m_Nodes(l).ParentNode = -2
                AddToFreeNodes(l)
                l = m_Nodes(l).NextNode
            Loop

        End Sub

        ''' <summary>
        ''' Find a node based on its key and return it's index
        ''' </summary>
        ''' <param name="Key">The key to search for in the collection</param>
        ''' <returns>If the node is found, returns its index. If not, returns -1</returns>
        Public Function GetIndex(ByVal Key As String) As Integer
            Dim retVal As Integer = -1
            ' TryGetValue leaves retVal at 0 on failure, hence the explicit -1; the key "" returns
            ' 0, the root.
            If m_Keys.TryGetValue(Key, retVal) Then
                Return retVal
            Else
                Return -1
            End If
        End Function


        ''' <summary>
        ''' Splices Index in front of BeforeIndex by walking from FirstChild to its predecessor;
        ''' BeforeIndex must be in Parent's chain, and LastChild never changes because the new node
        ''' is never last.
        ''' </summary>
        Private Sub InsertBefore(ByVal Index As Integer, ByVal Parent As Integer, ByVal BeforeIndex As Integer)

            Dim i As Integer

            m_Nodes(Index).ParentNode = Parent
            m_Nodes(Parent).ChildCount += 1
            If m_Nodes(Parent).FirstChild = BeforeIndex Then
                m_Nodes(Parent).FirstChild = Index
            Else
                i = m_Nodes(Parent).FirstChild
                Do While m_Nodes(i).NextNode <> BeforeIndex
                    i = m_Nodes(i).NextNode
                Loop
                m_Nodes(i).NextNode = Index
            End If
            m_Nodes(Index).NextNode = BeforeIndex

        End Sub


        ''' <summary>
        ''' Constant time: if AfterIndex is the tail, Index becomes the new tail. FirstChild is not
        ''' touched, so AfterIndex must already be in the chain.
        ''' </summary>
        Private Sub InsertAfter(ByVal Index As Integer, ByVal Parent As Integer, ByVal AfterIndex As Integer)

            m_Nodes(Index).ParentNode = Parent
            m_Nodes(Parent).ChildCount += 1
            If m_Nodes(Parent).LastChild = AfterIndex Then
                m_Nodes(Parent).LastChild = Index
            End If
            m_Nodes(Index).NextNode = m_Nodes(AfterIndex).NextNode
            m_Nodes(AfterIndex).NextNode = Index

        End Sub


        ''' <summary>
        ''' Shifts Index and its subtree by the same delta, walking in pre-order while ignoring
        ''' expansion. The walk stops when the next node, once shifted, would not be deeper than
        ''' Index, meaning it lies outside the subtree. Example: moving level 2 to 4 gives a delta
        ''' of 2; a child at 3 becomes 5 &gt; 4 and continues, while a sibling at 2 would give 4 and
        ''' stops.
        ''' </summary>
        Private Sub RefreshLevels(ByVal NewLevel As Integer, ByVal Index As Integer)

            Dim l, i As Integer

            l = NewLevel - m_Nodes(Index).Level
            m_Nodes(Index).Level = NewLevel

            i = m_Nodes(Index).FirstChild
            Do While i >= 1 AndAlso m_Nodes(i).Level + l > m_Nodes(Index).Level
                m_Nodes(i).Level += l
                i = GetNextIndexLinear(i, Index, False)
            Loop

        End Sub

        ''' <summary>
        ''' Get a node based on its key
        ''' </summary>
        ''' <param name="Key">The key of the node you want to return</param>
        ''' <returns>If the node is found it returns it. Otherwise, returns Nothing</returns>
        Public Function GetNodeK(ByVal Key As String) As Node
            ' A missing key raises inside the dictionary lookup, and the catch turns that into
            ' Nothing.
            Try
                Return m_Nodes(m_Keys(Key))
            Catch
                Return Nothing
            End Try
        End Function

        Public Function GetNodeN(ByVal Index As Integer) As Node
            Try
                ' Only indexes outside the array are caught; a freed slot within bounds is
                ' returned as it is, with ParentNode -2.
                Return m_Nodes(Index)
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Only the key changes and the slot stays the same, so all links remain valid; a NewKey
        ''' that differs from OldKey only in case is rejected, because the comparer treats them as
        ''' equal.
        ''' </summary>
        Friend Sub Rename(ByVal OldKey As String, ByVal NewKey As String)

            If Not m_Keys.ContainsKey(OldKey) Then Throw New Exception("OldKey doesn't exist !")
            If m_Keys.ContainsKey(NewKey) Then Throw New Exception("NewKey already exist !")

            Dim l As Integer

            l = m_Keys(OldKey)
            m_Nodes(l).Key = NewKey
            m_Keys.Remove(OldKey)
            m_Keys.Add(NewKey, l)

        End Sub


        Public Sub SetData(ByVal Index As Integer, ByVal Obj As Object)

            ' Index 0 is rejected, so the root never carries data.
            If Index <= 0 OrElse Index > m_NodeCount Then
                Throw New ArgumentException("index out of range")
            End If

            m_Nodes(Index).Data = Obj
        End Sub

        Public Sub SetUpperBound(ByVal UppBound As Integer)
            ' ReDim without Preserve gives an array of default slots with upper bound UppBound +
            ' 1.
            ReDim m_Nodes(UppBound + 1)
        End Sub

        ''' <summary>
        ''' One pre-order step: the first child (when expanded or when expansion is ignored), else
        ''' the next sibling, else the next sibling of the nearest ancestor that has one. It returns
        ''' 0 when the climb reaches rootindex, -1 when it climbs up to the root, and also 0 (the
        ''' function's default) for a top-level node with no next sibling. Example: A has children B
        ''' and C, and B has child D; from D the result is C, and from C with rootindex A it is 0.
        ''' </summary>
        Public Function GetNextIndexLinear(ByVal FromIndex As Integer, ByVal rootindex As Integer, Optional ByVal RespectExpansion As Boolean = True) As Integer

            If FromIndex <= 0 OrElse FromIndex > m_NodeCount Then
                Throw New ArgumentException("Index out of Range !")
            Else
                Dim n As Node = m_Nodes(FromIndex)
                If n.FirstChild > 0 AndAlso (n.Expanded OrElse RespectExpansion = False) Then
                    Return n.FirstChild
                ElseIf n.NextNode > 0 Then
                    Return n.NextNode
                ElseIf n.ParentNode > 0 Then

                    Dim tmp As Integer = n.ParentNode
                    ' tmp reaching 0 (the root, whose NextNode is 0) ends the climb through the
                    ' tmp > 0 test.
                    Do While m_Nodes(tmp).NextNode <= 0 AndAlso tmp > 0 AndAlso tmp <> rootindex
                        tmp = m_Nodes(tmp).ParentNode
                    Loop
                    If tmp <= 0 Then
                        Return -1
                    ElseIf tmp = rootindex Then
                        Return 0
                    Else

                        Return m_Nodes(tmp).NextNode
                    End If


                End If
            End If

        End Function

        Public Function KeyExists(ByVal Key As String) As Boolean
            ' "" returns False (the default) even though the root is registered under it.
            If Key <> "" Then
                Return m_Keys.ContainsKey(Key)
            End If
        End Function

        Public Sub SetExpanded(ByVal Index As Integer, ByVal Value As Boolean)
            ' Only affects GetNextIndexLinear when RespectExpansion is True.
            m_Nodes(Index).Expanded = Value
        End Sub

        Public ReadOnly Property MaxLevel() As Integer
            Get
                Return m_MaxLevel
            End Get
        End Property


    End Class
End Namespace
