' Keeps the containers shown inside one host PictureBox, each paired with its own BW2PictureBox,
' in two parallel arrays that share indexes and grow in steps of m_OverHead. Order on screen comes
' not from the arrays but from linked chains: the top-level chain starts at
' m_Containers(m_FirstContainer) and runs through NextContainer, and each parent's children form a
' chain from Parent.FirstChild. AddContainer only allocates and wires a container, so every public
' add, move or remove must then relink the chain and call Arrange or Chainarrange to reposition.
' Containers created outside edit mode go into m_NotToSave, which leaves them out of the layout
' stream and out of edit-mode switching.
#Region "Imports"
Imports OblaTec.BW2Browser.FunctionLib.Functions
Imports OblaTec.BW2Browser.BusinessObjects
#End Region

Namespace Forms

    Friend Class Containers
        Implements IDisposable

#Region "Events declaration"
#End Region

#Region "Private elements"
        Private WithEvents m_Box As PictureBox
        ''' <summary>
        ''' Growth step for both arrays, so the arrays are usually longer than m_ContainerCount and
        ''' their spare slots hold Nothing.
        ''' </summary>
        Private m_OverHead As Integer = 5
        ' Array of containers
        Private m_Containers(-1) As Container
        ' m_ContainerCount indicates the containercount
        Private m_ContainerCount As Integer
        ' First Element
        Private m_FirstContainer As Integer = -1
        ' Array of pictureboxes  
        Private m_Boxes(-1) As PictureBox
        Private m_SideBorder As Integer = 5
        Private m_UpperBorder As Integer = 5
        Private m_LowerBorder As Integer = 5
        Private m_DistanceBetween As Integer = 5
        Private m_Host As FormHost
        ''' <summary>
        ''' Key and value are both the container itself; only membership is ever tested.
        ''' </summary>
        Private m_NotToSave As Hashtable = New Hashtable
        Private m_App As Application
#End Region

#Region "Constructor and public disposal"
        Friend Sub New(ByVal Box As PictureBox, ByVal Host As FormHost, ByVal App As Application)
            MyBase.New()
            m_Box = Box
            m_Host = Host
            m_App = App
        End Sub

        ''' <summary>
        ''' Only the first m_ContainerCount slots can hold live containers, so the loop stops there;
        ''' the picture boxes are released by reference only, not disposed here.
        ''' </summary>
        Friend Sub Dispose() Implements IDisposable.Dispose
            m_Box = Nothing
            m_Host = Nothing
            m_App = Nothing
            Dim Index As Integer
            For Index = 0 To m_ContainerCount - 1
                If Not m_Containers(Index) Is Nothing Then
                    m_Containers(Index).Dispose()
                    m_Containers(Index) = Nothing
                End If
            Next
            m_Containers = Nothing
            m_Boxes = Nothing
            m_NotToSave = Nothing
        End Sub
#End Region

#Region "Add and Remove"
        ''' <summary>
        ''' Marks c and all its descendants, unlinks c from its chain, then compacts both arrays in
        ''' their old order and recomputes m_FirstContainer from Top.
        ''' </summary>
        Public Sub Remove(ByVal c As Container)
            ' We nemen het eerst wel heel letterlijk
            If m_FirstContainer < 0 Then Exit Sub
            Dim RemoveHash As Hashtable = New Hashtable
            Dim Index As Integer
            ' RemoveArray markeert welke er weg moeten 
            Dim RemoveArray(m_Containers.Length) As Boolean

            ' Top stays the current head unless c itself is the head, in which case its successor
            ' takes over and moves to the top-left border.
            Dim Top As Container = m_Containers(m_FirstContainer)
            For Index = 0 To m_ContainerCount - 1
                If m_Containers(Index) Is c Then
                    RemoveArray(Index) = True
                    RemoveHash(c) = 1
                    Exit For
                End If
            Next
            If c.Parent Is Nothing AndAlso m_Containers(m_FirstContainer) Is c Then
                Top = c.NextContainer
                If Not Top Is Nothing Then c.NextContainer.Position = New Point(m_SideBorder, m_UpperBorder)
            Else
                ' c heads a child chain, so the parent's FirstChild moves on to c's successor.
                If Not c.Parent Is Nothing AndAlso c Is c.Parent.FirstChild Then
                    c.Parent.FirstChild = c.NextContainer
                    c.NextContainer = Nothing

                Else
                    ' Otherwise c sits inside a chain; walk from that chain's head to its
                    ' predecessor and bridge over c.
                    Dim Prev As Container
                    If c.Parent Is Nothing Then
                        Prev = m_Containers(m_FirstContainer)
                    Else
                        Prev = c.Parent.FirstChild
                    End If
                    While Not Prev Is Nothing AndAlso Prev.NextContainer IsNot c

                        Prev = Prev.NextContainer
                    End While
                    If Not Prev Is Nothing Then
                        Prev.NextContainer = c.NextContainer
                        c.NextContainer = Nothing
                    End If
                End If
            End If
            ' Any container whose parent is already marked is marked with its later descendants,
            ' and Index is reset so the scan runs again and catches children stored before their
            ' parent in the array.
            If Not c.FirstChild Is Nothing Then
                For Index = 0 To m_ContainerCount - 1
                    If Not m_Containers(Index).Parent Is Nothing AndAlso Not RemoveHash.ContainsKey(m_Containers(Index)) _
                        AndAlso RemoveHash.ContainsKey(m_Containers(Index).Parent) Then
                        RemoveArray(Index) = True
                        RemoveHash(m_Containers(Index)) = 1
                        RemoveChildren(Index, RemoveArray)
                        Index = 0
                    End If
                Next
            End If


            ' Vrij efficient kopieren : 
            Dim NewArray(m_Containers.GetUpperBound(0)) As Container
            ' RemoveArray was sized one slot past the array's upper bound, so every index up to
            ' GetUpperBound(0) can be tested below.
            Dim NewBoxArray(m_Boxes.GetUpperBound(0)) As PictureBox

            Dim LIndex As Integer = -1
            Dim NIndex As Integer
            Dim RC As Integer
            ' Removed entries are disposed and their boxes taken off m_Box; kept entries shift
            ' down to NIndex, and LIndex records where Top lands, e.g. removing index 0 when Top
            ' is at index 1 gives LIndex 0.
            For Index = 0 To m_Containers.GetUpperBound(0)
                If RemoveArray(Index) Then
                    m_Containers(Index).Dispose()
                    m_Containers(Index) = Nothing
                    m_Box.Controls.Remove(CType(m_Boxes(Index), System.Windows.Forms.Control))
                    m_Boxes(Index).Dispose()
                    m_Boxes(Index) = Nothing
                    RC += 1
                Else
                    If m_Containers(Index) Is Top AndAlso Not Top Is Nothing Then
                        LIndex = NIndex
                    End If
                    NewArray(NIndex) = m_Containers(Index)
                    NewBoxArray(NIndex) = m_Boxes(Index)
                    NIndex += 1
                End If
            Next

            m_FirstContainer = LIndex
            m_ContainerCount = m_ContainerCount - RC
            ' Trims to the kept count plus m_OverHead spare slots: with 3 kept, the upper bound
            ' becomes 7.
            ReDim Preserve NewArray(NIndex + m_OverHead - 1)
            ReDim Preserve NewBoxArray(NIndex + m_OverHead - 1)
            m_Containers = NewArray
            m_Boxes = NewBoxArray

            ' De functie add kan een nul pointer geven, als er geen containers op het scherm zijn
            If m_ContainerCount = 0 Then Add()

            ' Once c's parent has no children left it is refreshed so it can redraw without them.
            If Not c.Parent Is Nothing AndAlso c.Parent.FirstChild Is Nothing Then
                c.Parent.Refresh()
            End If
            Arrange()
        End Sub

        ''' <summary>
        ''' Only indexes after Index are scanned, so this relies on children being stored after
        ''' their parent; the restart loop in Remove handles the other order.
        ''' </summary>
        Private Sub RemoveChildren(ByVal Index As Integer, ByRef RemoveArray() As Boolean)
            For j As Integer = Index + 1 To m_ContainerCount - 1
                If m_Containers(j).Parent Is m_Containers(Index) Then
                    RemoveArray(j) = True
                    RemoveChildren(j, RemoveArray)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Appends a new container at the end of the top-level chain, or makes it the head when no
        ''' chain exists yet.
        ''' </summary>
        Public Sub Add()
            Dim c As Container = AddContainer()

            If m_FirstContainer < 0 Then
                ' AddContainer has already raised the count, so count minus one is the new
                ' container's index.
                m_FirstContainer = m_ContainerCount - 1
                c.Position = New Point(m_SideBorder, m_UpperBorder)
                c.Chainarrange()
            Else
                Dim PC As Container = m_Containers(m_FirstContainer)
                While Not PC.NextContainer Is Nothing
                    PC = PC.NextContainer
                End While
                PC.NextContainer = c
                PC.Chainarrange()
            End If
            If Not m_Host.Editmode Then
                m_NotToSave.Add(c, c)
            End If
        End Sub

        ''' <summary>
        ''' Inserts a new container as the sibling right after Previous, sharing its parent, or at
        ''' the front of the top-level chain when Previous is Nothing; returns Nothing if Previous
        ''' belongs to another Containers.
        ''' </summary>
        Public Function Add(ByVal Previous As Container) As Container
            If Not Previous Is Nothing AndAlso Not Previous.Containers Is Me Then Return Nothing
            Dim c As Container = AddContainer()
            If Previous Is Nothing Then
                If m_FirstContainer > -1 Then
                    c.NextContainer = m_Containers(m_FirstContainer)
                End If
                m_FirstContainer = m_ContainerCount - 1
                c.Position = New Point(m_SideBorder, m_UpperBorder)
                Me.Arrange()

            Else
                c.Parent = Previous.Parent
                c.NextContainer = Previous.NextContainer
                Previous.NextContainer = c
                Previous.Refresh()
                Previous.Chainarrange()
            End If
            If Not m_Host.Editmode Then
                m_NotToSave.Add(c, c)
            End If
            Return c

        End Function


        ''' <summary>
        ''' Allocates the next slot in both arrays, creates and hosts its picture box, copies the
        ''' host's edit mode and forwards its ControlEvent; the container is not yet linked into any
        ''' chain, so callers must do that.
        ''' </summary>
        Friend Function AddContainer() As Container
            m_ContainerCount += 1
            ' The arrays grow once the count passes their upper bound: starting empty, count 1
            ' exceeds -1 and m_Containers grows to upper bound 4, and count 5 grows it to 9, so
            ' index count minus one always fits.
            If m_Containers.GetUpperBound(0) < m_ContainerCount Then
                ReDim Preserve m_Containers(m_Containers.GetUpperBound(0) + m_OverHead)
                ' m_Boxes is sized from m_Containers' already enlarged bound, so it ends up longer
                ' than m_Containers.
                ReDim Preserve m_Boxes(m_Containers.GetUpperBound(0) + m_OverHead)

            End If
            Dim DP As BW2PictureBox = New BW2PictureBox
            m_Box.Controls.Add(DP)
            m_Boxes(m_ContainerCount - 1) = DP
            m_Containers(m_ContainerCount - 1) = New Container(DP, Me, m_Host, m_App)
            m_Containers(m_ContainerCount - 1).Editmode = m_Host.Editmode
            AddHandler m_Containers(m_ContainerCount - 1).ControlEvent, AddressOf Me.ControlEventHandler

            Return (m_Containers(m_ContainerCount - 1))
        End Function

#End Region

#Region "Querry Functions"
        ''' <summary>
        ''' Appends a child at the end of Parent's child chain, starting the chain when Parent has
        ''' none, then refreshes and re-lays out from Parent.
        ''' </summary>
        Public Sub AddChild(ByVal Parent As Container)
            Dim c As Container = AddContainer()
            c.Parent = Parent
            If Parent.FirstChild Is Nothing Then
                Parent.FirstChild = c
            Else
                Dim LastChild As Container = Parent.FirstChild
                While Not LastChild.NextContainer Is Nothing
                    LastChild = LastChild.NextContainer
                End While
                LastChild.NextContainer = c
                LastChild.Refresh()
            End If
            If Not m_Host.Editmode Then
                m_NotToSave.Add(c, c)
            End If
            Parent.Refresh()
            Parent.Chainarrange()
        End Sub
#End Region

#Region "Container functionalities"
        Public ReadOnly Property Count() As Integer
            Get
                Return m_ContainerCount
            End Get
        End Property

        ''' <summary>
        ''' Swaps c with its predecessor in whichever chain holds it: for A, B, C, moving C up
        ''' relinks to A, C, B. If c is already a head, GetPrevious returns Nothing and nothing
        ''' changes.
        ''' </summary>
        Public Sub MoveUp(ByVal c As Container)
            If m_FirstContainer < 0 Then Exit Sub
            Dim Previous As Container = GetPrevious(c)
            Dim PPrevious As Container = GetPrevious(Previous)

            If Previous Is Nothing Then Exit Sub
            Previous.NextContainer = c.NextContainer
            c.NextContainer = Previous
            ' With no predecessor's predecessor, c becomes the new head, so either
            ' m_FirstContainer must point at c's array index or the parent's FirstChild must
            ' change.
            If PPrevious Is Nothing Then 'Previous Is the first, or previous is the firstchild
                'First check if C is not the first container: 
                If c.Parent Is Nothing Then
                    For i As Integer = 0 To m_ContainerCount - 1
                        If m_Containers(i) Is c Then
                            m_FirstContainer = i
                            Exit For
                        End If
                    Next
                    c.Position = New Point(m_SideBorder, m_UpperBorder)
                Else
                    c.Parent.FirstChild = c
                End If
            Else
                PPrevious.NextContainer = c
            End If
            Arrange()
        End Sub

        ''' <summary>
        ''' Moving down is done as moving the successor up, so the same relinking rules apply.
        ''' </summary>
        Public Sub MoveDown(ByVal c As Container)
            If m_FirstContainer < 0 OrElse c.NextContainer Is Nothing Then Exit Sub
            MoveUp(c.NextContainer)
        End Sub

        ''' <summary>
        ''' Walks c's own chain from its head; returns Nothing when c is the head or is not found in
        ''' that chain.
        ''' </summary>
        Private Function GetPrevious(ByVal c As Container) As Container
            If m_FirstContainer < 0 OrElse c Is Nothing Then Return Nothing
            Dim Prev As Container
            If c.Parent Is Nothing Then
                Prev = m_Containers(m_FirstContainer)
            Else
                Prev = c.Parent.FirstChild
            End If
            While Not Prev Is Nothing AndAlso Prev.NextContainer IsNot c
                Prev = Prev.NextContainer
            End While
            Return Prev
        End Function

        ''' <summary>
        ''' Places the first visible top-level container at the side and upper borders and lets it
        ''' lay out the chain from there.
        ''' </summary>
        Public Sub Arrange()
            Dim C As Container = GetFirstPossible()
            If Not C Is Nothing Then
                C.Position = New Point(m_SideBorder, m_UpperBorder)
                C.Chainarrange()
            End If
        End Sub

        ''' <summary>
        ''' Walks the visible containers with layout suspended; m_RecomputingHeights is raised
        ''' during the walk so other code can tell a height pass is running.
        ''' </summary>
        Public Sub RecomputeHeights()
            If Box Is Nothing Then Exit Sub

            Box.SuspendLayout()
            m_RecomputingHeights = True

            Dim C As Container = GetFirstPossible()
            While Not C Is Nothing
                C.SetHeightExternal()
                C = C.GetNextPossible()
            End While
            m_RecomputingHeights = False
            Box.ResumeLayout()
        End Sub

        Friend m_RecomputingHeights As Boolean
        ' De firstcontainer is de container die niet een parent heeft. 
        Friend Function GetFirstPossible() As Container
            ' Rejects an index outside the array, which covers the empty state after Clear.
            If m_FirstContainer < 0 OrElse m_FirstContainer > m_Containers.GetUpperBound(0) Then Return Nothing
            Dim C As Container = m_Containers(m_FirstContainer)
            ' Outside edit mode a head marked m_NoAP or protected is skipped via GetNextPossible;
            ' in edit mode the raw head is returned.
            If Not C Is Nothing AndAlso Not m_Host.Editmode Then
                If C.m_NoAP OrElse C.m_Protector.IsProtected Then
                    C = C.GetNextPossible()
                End If
            End If
            Return C
        End Function

#End Region

#Region " Layout"

        ''' <summary>
        ''' Exits when there is no context or no head; children are not walked here.
        ''' </summary>
        Public Overridable Sub ExportLayout(ByVal tw As System.Xml.XmlTextWriter, ByVal Context As ExportContext)
            If Context Is Nothing OrElse m_FirstContainer < 0 Then Exit Sub
            Dim C As Container = m_Containers(m_FirstContainer)
            While Not C Is Nothing
                ' Only top-level containers are exported here, in chain order.
                C.ExportLayout(tw, Context)
                C = C.NextContainer
            End While
        End Sub

        ''' <summary>
        ''' Writes an Int32 count followed by each saved top-level container's own data, skipping
        ''' those in m_NotToSave; the count is taken in a first pass so it matches what the second
        ''' pass writes.
        ''' </summary>
        Public Sub GetLayoutStream(ByRef Writer As System.IO.BinaryWriter)
            ' Write all containers, close to the structure of the globals
            Dim C As Container
            Dim ContainerCount As Integer
            If m_FirstContainer < 0 OrElse m_Containers.Length < 1 Then
                ContainerCount = 0
            Else
                C = m_Containers(m_FirstContainer)
                ' Getting the containerCount
                While Not C Is Nothing
                    If Not m_NotToSave.ContainsKey(C) Then
                        ContainerCount += 1
                    End If
                    C = C.NextContainer
                End While
            End If
            Writer.Write(ContainerCount)
            If ContainerCount > 0 Then
                C = m_Containers(m_FirstContainer)
                While Not C Is Nothing
                    If Not m_NotToSave.ContainsKey(C) Then
                        C.GetLayoutStream(Writer)
                    End If
                    C = C.NextContainer
                End While
            End If
        End Sub

        ''' <summary>
        ''' Reads the count once as the loop bound and rebuilds that many containers as a top-level
        ''' chain, the first one becoming the head; a count of zero or less adds nothing. The host
        ''' box is hidden while they are created.
        ''' </summary>
        Public Sub SetLayoutStream(ByRef Reader As System.IO.BinaryReader)
            m_Box.Visible = False
            Dim Index As Integer
            Dim C As Container, PC As Container
            ' New containers are appended to whatever already exists, so callers needing a fresh
            ' load should Clear first.
            For Index = 1 To Reader.ReadInt32
                C = AddContainer()
                If PC Is Nothing Then
                    m_FirstContainer = m_ContainerCount - 1
                    C.Position = New Point(m_SideBorder, m_UpperBorder)
                Else
                    PC.NextContainer = C
                End If
                C.SetLayoutStream(Reader)
                PC = C
            Next
            m_Box.Visible = True
        End Sub

        ''' <summary>
        ''' Widens each container to the host's client width less both side borders, e.g. 400 gives
        ''' 390, then recomputes heights; a zero width is skipped and any exception is swallowed.
        ''' </summary>
        Private Sub m_Box_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Box.Resize
            Try

                If m_Box.ClientSize.Width > 0 Then
                    For i As Integer = 0 To m_ContainerCount - 1
                        m_Containers(i).Box.Width = m_Box.ClientSize.Width - 2 * m_SideBorder
                    Next
                End If
                RecomputeHeights()
            Catch
            End Try
        End Sub
#End Region

#Region "Events"

#Region "Declare Event"
        Public Event ControlEvent(ByVal sender As Control, ByVal e As ControlEventArg)
#End Region

#Region "Fire Event"
        ' eventname(s as control, e as ControlEventArg)
        Private Sub ControlEventHandler(ByVal sender As Control, ByVal e As ControlEventArg)
            ' Forwards every container's ControlEvent to listeners of this collection unchanged.
            RaiseEvent ControlEvent(sender, e)

        End Sub
#End Region

#End Region

#Region "Collection Support"
        ''' <summary>
        ''' An index outside the array returns Nothing via the catch, and spare slots past Count
        ''' also return Nothing.
        ''' </summary>
        Public Function Item(ByVal Index As Integer) As Container
            Try
                Item = m_Containers(Index)
            Catch
                Item = Nothing
            End Try
        End Function
#End Region

#Region "Security"

        ''' <summary>
        ''' Lets each container update its own visibility, then rearranges so hidden ones are
        ''' skipped in the layout.
        ''' </summary>
        Friend Sub CheckVisibility()
            For i As Integer = 0 To m_ContainerCount - 1
                m_Containers(i).CheckVisibility()
            Next
            Arrange()
        End Sub
#End Region

#Region "Operator Options (EID 75 and up)"
        ''' <summary>
        ''' Containers in m_NotToSave keep their current edit mode when this switches.
        ''' </summary>
        Friend Sub SetEditmode(ByVal Value As Boolean)
            For i As Integer = 0 To m_ContainerCount - 1
                If Not m_NotToSave.ContainsKey(m_Containers(i)) Then
                    m_Containers(i).Editmode = Value
                End If
            Next
            Arrange()
        End Sub

#End Region

#Region "Clear"
        Public Sub Clear()

            ' Errors from any removal or disposal are ignored so the reset below always runs.
            On Error Resume Next
            For i As Integer = 0 To m_ContainerCount - 1
                If Not m_Box Is Nothing Then m_Box.Controls.Remove(m_Boxes(i))
                If Not m_Containers(i) Is Nothing Then m_Containers(i).Dispose()
            Next

            ' Arrays go back to empty and the head index to -1, the same state as a new instance.
            ReDim m_Boxes(-1)
            ReDim m_Containers(-1)
            m_ContainerCount = 0
            m_FirstContainer = -1

        End Sub
#End Region

#Region "Properties"
        Friend ReadOnly Property NotToSaves() As Hashtable
            Get
                Return m_NotToSave

            End Get
        End Property
        Public ReadOnly Property SideBorder() As Integer
            Get
                Return m_SideBorder
            End Get
        End Property

        Public ReadOnly Property LowerBorder() As Integer
            Get
                Return m_LowerBorder
            End Get
        End Property
        Public ReadOnly Property DistanceBetween() As Integer
            Get
                Return m_DistanceBetween
            End Get
        End Property

        Friend ReadOnly Property Box() As PictureBox
            Get
                Box = m_Box
            End Get
        End Property

        ''' <summary>
        ''' Returns the raw head even if it is hidden or protected, unlike GetFirstPossible.
        ''' </summary>
        Public ReadOnly Property FirstContainer() As Container
            Get
                If m_FirstContainer < 0 Then Return Nothing
                Try
                    FirstContainer = m_Containers(m_FirstContainer)
                Catch
                End Try
            End Get
        End Property
#End Region

    End Class


End Namespace
