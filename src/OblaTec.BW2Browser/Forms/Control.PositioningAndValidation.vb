' Lays out a control horizontally from a layout-hint string, follows container resizes and
' visibility changes, and batches data and display refreshes through two shared 50 ms timers.
' ValidateRect walks the hint tokens, moving a left point and then, after "X2", a right point, and
' turns the two points into X and width. The Container* notifications run ProcessVisibility, which
' raises Appears or Disappears and recurses into child controls. InvalidateData and
' InvalidateDisplay put the control on shared queues, and the timer ticks drain them by calling
' ValidateData, or ValidateDisplay then UpdateDisplay. Tab order comes from grouping neighbouring
' controls into clusters and sorting the clusters by position.
Option Explicit On
Option Strict On

Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Controls.Design
Imports OblaTec.BW2Global
Imports OblaTec.BW2Session

Namespace Forms
Partial Public Class Control
    Implements IDisposable
    Implements IComparable
    Implements IEditable
    Implements IntelliSensePropertyProvider

#Region "PRIVATE VARIABLES"



#End Region
#Region "POSITIONING"
    'ANCHORING


    Public Shared Sub ValidateRect(ByRef r As Rectangle, rp As Rectangle, LayoutHint As String)
        ' An empty hint leaves r untouched. Only X and Width are ever derived here; Y and Height
        ' stay as the caller passed them.
        If LayoutHint <> "" Then
            LayoutHint = LayoutHintUncompress(LayoutHint)
            ' DL is halved after every positioning token, so later tokens in the same section use
            ' finer offsets; "X2" resets it.
            Dim DL As Integer = DefaultDL
            Dim StepNr As Integer = 0
            r.X = rp.Left
            r.Width = rp.Width

            ' r0 keeps the parent rectangle so that "X2" can restore rp from it.
            Dim r0 As Rectangle = rp
            ' p(0) becomes the left edge and p(1) the right edge; both start on the parent's
            ' corners, so a hint without "X2" leaves the right edge at rp.Right.
            Dim p() As Point = {New Point(rp.Left, rp.Top), New Point(rp.Right, rp.Bottom)}

            ' i is 0 while tokens move the left edge and becomes 1 once "X2" is seen.
            Dim i As Integer = 0
            Dim j0, j1 As Integer
            For Each h As String In Split(LayoutHint, ";")

                ' j0 is the left half and j1 the rest, e.g. width 101 gives j0 50 and j1 51.
                j0 = rp.Width \ 2
                j1 = rp.Width - j0

                Select Case h

                    Case "L"
                        p(i).X = rp.X
                        DL \= 2


                    Case "LI"
                        p(i).X = rp.X + GetInnerOffset(j0, DL, StepNr)
                        DL \= 2

                    Case "LM"
                        p(i).X = rp.X + GetInnerOffset(j0, DL, 1)
                        DL \= 2

                    ' Places the edge DL pixels left of the middle: with rp.X 0, width 200 and DL
                    ' 8, LR gives 92 and RL gives 108.
                    Case "LR"
                        p(i).X = rp.X + j0 - DL
                        DL \= 2

                    Case "RL"
                        p(i).X = rp.X + j0 + DL
                        DL \= 2

                    ' Starts DL pixels right of the middle, then adds the inner offset measured
                    ' over the right half.
                    Case "RI"
                        p(i).X = rp.Right - j1 + DL + GetInnerOffset(j1, DL, StepNr)
                        DL \= 2

                    Case "RM"
                        p(i).X = rp.Right - j1 + DL + GetInnerOffset(j1, DL, 1)
                        DL \= 2

                    Case "R"
                        p(i).X = rp.Right
                        DL \= 2

                    ' Switches to the right edge and resets DL; StepNr is set to -1 so the
                    ' increment at the end of the loop makes it 0 for the next token.
                    Case "X2"
                        i = 1
                        rp = r0
                        DL = DefaultDL
                        StepNr = -1


                    Case Else
                        ' A percentage token shifts the current point by that share of the width,
                        ' rounded, e.g. "25%" on width 200 gives (5000+50)\100 = 50. The result is
                        ' clamped to the parent's left and right edges.
                        If h.EndsWith("%") Then
                            Dim x As Integer = ((CInt(h.Substring(0, h.Length - 1)) * rp.Width) + 50) \ 100
                            p(i).X += x
                            If p(i).X >= rp.Right Then
                                p(i).X = rp.Right
                            ElseIf p(i).X < rp.Left Then
                                p(i).X = rp.Left
                            End If


                        ElseIf IsNumeric(h) Then
                            ' A plain number shifts the current point by that many pixels, clamped
                            ' like the percentage case.
                            Dim x As Integer = CInt(h)
                            p(i).X += x
                            If p(i).X >= rp.Right Then
                                p(i).X = rp.Right
                            ElseIf p(i).X < rp.Left Then
                                p(i).X = rp.Left
                            End If


                        End If


                End Select
                ' StepNr counts every token in the current section, including tokens that match no
                ' case.
                StepNr += 1
            Next

            ' A right edge strictly inside the parent is pulled back 2 pixels; a control reaching
            ' the parent's right edge keeps its full width.
            If p(1).X > r0.Left AndAlso p(1).X < r0.Right Then
                p(1).X -= 2
            End If


            r.X = p(0).X
            r.Width = p(1).X - p(0).X

        End If
    End Sub

#End Region
#Region "POSITIONING-2"

    ''' <summary>
    ''' Builds a "token:offset:dl" list joined by ";" for the positioning tokens L, LI, R and RI.
    ''' Any token first takes the pending offset from the tokens before it, so "10;25%;L" lets "25%"
    ''' take "10", and "L" then gets "L:25%:dl". A pixel value wins over a pending percentage. A
    ''' percentage of 50 cannot be told apart from none and is written as empty. LM, LR, RL, RM, X2,
    ''' AUTO and W add no entry.
    ''' </summary>
    Public Function LayoutHintXML(hint As String) As String
        Dim s As String = ""
        If hint <> "" Then

            Dim dl As Integer = DefaultDL
            Dim a As Integer = 50
            Dim x As Integer = -1

            For Each h As String In Split(hint, ";")
                Dim hw As String = ""

                ' Computed before the current token is examined, so a percentage or number token
                ' also takes whatever was pending.
                If x >= 0 Then
                    hw = CStr(x)
                    x = -1
                ElseIf a = 50 Then
                    hw = ""
                Else
                    hw = CStr(a) + "%"
                    a = 50
                End If

                Select Case h
                    Case "L", "LI"
                        s += ";" & h + ":" + hw + ":" + dl.ToString
                        dl \= 2
                    Case "R", "RI"
                        s += ";" & h + ":" + hw + ":" + dl.ToString
                        dl \= 2
                    Case "AUTO", "W"

                    Case Else
                        If h.EndsWith("%") Then
                            a = CInt(h.Substring(0, h.Length - 1))
                        ElseIf IsNumeric(h) Then
                            x = CInt(h)
                        End If
                End Select
            Next

            ' Drops the leading ";" that each entry is added with.
            If s.Length > 0 Then s = s.Substring(1)
        End If
        Return s
    End Function
    ''' <summary>
    ''' With Alt held only an exact match counts; otherwise the distance may be up to dl inclusive,
    ''' e.g. x 100, x2 104, dl 4 gives True.
    ''' </summary>
    Public Shared Function IsNear(x As Integer, x2 As Integer, dl As Integer, AltPressed As Boolean) As Boolean
        If AltPressed Then
            Return x2 = x
        ElseIf Math.Abs(x2 - x) <= dl Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Sub UpdateLayoutHint(AltPressed As Boolean)
        ' An "ABS" hint is fixed and never recalculated.
        If m_LayoutHint = "ABS" Then Return
        Dim h As String = CalculateLayoutHint(AltPressed)
        ' Assigned through the property so that validation and the editor's property refresh both
        ' run.
        LayoutHint = h
    End Sub
    Public Property LayoutHint As String
        Get
            Return m_LayoutHint
        End Get
        Set(Value As String)
            m_LayoutHint = Value
            ValidateLayoutHint()
            FormHost.RefreshEditProperties()
        End Set
    End Property
    ''' <summary>
    ''' Stores the hint without ValidateLayoutHint and without refreshing the edit properties.
    ''' </summary>
    Friend Sub SetLayoutHintInternal(h As String)
        m_LayoutHint = h
    End Sub
    Protected Overridable Sub OnContainerResize()
    End Sub
    Friend Sub ContainerResize()

        ' Only controls without a parent control follow the container here.
        If m_Parent Is Nothing Then

            OnContainerResize()

            ' A layout hint takes precedence over anchoring.
            If m_LayoutHint <> "" Then
                ValidateLayoutHint()
            Else
                If m_Anchor.Active Then

                    ' The old rectangle is kept so that the resize, move and invalidation steps
                    ' below fire only on a real change.
                    Dim [oR] As Rectangle = Rect
                    Dim R As Rectangle = m_Anchor.GetRect(Name + ".ContainerResize", m_Container.GetRectangle, Rect)

                    ' In edit mode the anchor moves the control only horizontally; the stored Y
                    ' and height are kept.
                    If Container.Editmode Then
                        R.Height = Rect.Height
                        R.Y = Rect.Y
                    End If


                    m_Position = R.Location
                    If Not Container.Editmode Then
                        ' At run time an anchored control is never made shorter than its original
                        ' height.
                        If R.Height < OriginalSize.Height Then R.Height = OriginalSize.Height
                    End If
                    m_Size = R.Size

                    If Not m_Size.Equals([oR].Size) Then
                        BeforeOnResize(m_Position, m_Size)
                    End If
                    If Not m_Position.Equals([oR].Location) Then
                        BeforeOnMove(m_Position, m_Size)
                    End If

                    If Not [oR].Equals(R) Then InvalidateDisplay()

                    ' Rect is read after m_Position and m_Size were updated.
                    If Container.Box IsNot Nothing Then Container.Box.Invalidate(Rect)

                End If
            End If
        End If

    End Sub

    Friend Sub ContainerExpand()
        ProcessVisibility()
        ' After the container expands, or the control's page is entered, the anchor is applied
        ' again once visibility has been processed.
        If m_Anchor.Active Then
            ContainerResize()
        End If
    End Sub
    Friend Sub ContainerCollapse()
        ProcessVisibility()
    End Sub
    Friend Sub ContainerLeavePage()
        ProcessVisibility()
    End Sub
    Friend Sub ContainerEnterPage()
        ProcessVisibility()
        If m_Anchor.Active Then
            ContainerResize()
        End If
    End Sub
    Friend Sub ContainerHide()
        ProcessVisibility()
    End Sub
    Friend Sub ContainerShow()
        ProcessVisibility()
    End Sub
    Friend Sub ContainerContextChanged()
        ' Protection is rechecked before visibility is recomputed.
        m_Protector.CheckProtected(RoleProtector.ProtectionLevel.ReadWrite)
        ProcessVisibility()
    End Sub

    Public ReadOnly Property NotYetVisible() As Boolean
        Get
            ' True only while the control has never been shown and is currently hidden.
            Return Not (m_OnceVisible) AndAlso m_LastHidden
        End Get
    End Property
    Friend Sub ProcessVisibility()
        Dim newHidden As Boolean = Hidden()
        Dim initialAppeared As Boolean
        ' Everything except the final assignment runs only when the hidden state has changed, so
        ' repeated calls are cheap and raise nothing.
        If m_LastHidden <> newHidden Then
            ' The first change to visible sets m_OnceVisible and makes Appears run with FirstTime
            ' True, exactly once.
            If Not (m_OnceVisible) AndAlso Not (newHidden) Then
                m_OnceVisible = True
                initialAppeared = True
            End If
            ' During initialization only the wanted visibility is recorded; no appear or disappear
            ' handling runs.
            If m_Initializing Then
                m_InitializingVisible = Not (newHidden)
            Else
                If newHidden Then
                    Disappears()
                Else
                    Appears(initialAppeared)
                    InvalidateDisplay()
                End If
            End If
            Dim i As Integer
            ' Children are re-evaluated only when this control's state changed.
            For i = 0 To m_ChildCount - 1
                m_Children(i).ProcessVisibility()
            Next
        End If
        m_LastHidden = newHidden
    End Sub
    Public Sub CallBeforeProcessVisibility()
        OnBeforeProcessVisibility()
    End Sub
    Protected Overridable Sub OnBeforeProcessVisibility()
    End Sub
    Friend Sub CallOnLayout()
        ' The init state only moves forward, so a later layout pass never lowers a state such as
        ' Appeared.
        If m_ControlInitState < ControlInitState.LoadingLayout Then
            m_ControlInitState = ControlInitState.LoadingLayout
        End If
        Dim eargs As New ControlEventArg("OnLayout", Nothing)
        ' The container event is raised before the OnLayout override runs.
        Container.RaiseControlEvent(Me, eargs)
        OnLayout()
        If m_ControlInitState < ControlInitState.LayoutComplete Then
            m_ControlInitState = ControlInitState.LayoutComplete
        End If
    End Sub
    Protected Overridable Sub OnLayout()
    End Sub


    ''' <summary>
    ''' The data queue may hold duplicates; the tick validates each control only once per batch.
    ''' </summary>
    Protected Shared Sub AddDataValidationControl(c As Control)
        ' The timer object is the lock shared with the tick handler, so queue changes and draining
        ' do not interleave.
        SyncLock ms_DataValidationTimer
            ms_DataValidationControlList.Add(c)
            If Not ms_DataValidationTimer.Enabled Then
                ms_DataValidationTimer.Interval = 50
                ms_DataValidationTimer.Enabled = True
            End If

        End SyncLock
    End Sub
    Protected Shared Sub RemoveDataValidationControl(c As Control)
        SyncLock ms_DataValidationTimer
            ms_DataValidationControlList.Remove(c)
        End SyncLock
    End Sub
    Private Shared Sub ms_DataValidationTimer_Tick(sender As Object, e As EventArgs) Handles ms_DataValidationTimer.Tick
        ' The busy flag stops a tick from re-entering while another is running. The Return inside
        ' the Try still runs the Finally that clears it.
        If ms_busy_DataValidationTimer Then Return
        ms_busy_DataValidationTimer = True
        Try

            Dim dvcl() As Control

            SyncLock ms_DataValidationTimer
                If ms_DataValidationControlList.Count = 0 Then Return
                dvcl = ms_DataValidationControlList.ToArray
                ' The queue is emptied before validating, so controls invalidated during this pass
                ' are queued for a later tick.
                ms_DataValidationControlList.Clear()
                Dim nr As Integer = 0
                For Each c As Control In dvcl
                    If Not c.Disposed Then
                        ' Controls that have not yet appeared are dropped from the batch; Appears
                        ' queues them again if their data is still invalid.
                        If c.ControlInitState >= ControlInitState.Appeared Then
                            ' Only the last occurrence of a control is validated: for a batch [A,
                            ' B, A], A at index 0 is skipped, then B and A at index 2 run.
                            If Array.LastIndexOf(dvcl, c) = nr Then
                                Try
                                    c.ValidateData()
                                Catch ex As SessionException
                                    ' Session errors are shown to the user through the business
                                    ' item; all other exceptions are ignored so the rest of the
                                    ' batch still runs.
                                    c.Container.BusinessItem.ExecuteAsInteractive(Sub(itx As IInteractive) itx.DisplayException(ex), Nothing)
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    End If
                    nr += 1
                Next
            End SyncLock

        Finally
            ms_busy_DataValidationTimer = False
        End Try
    End Sub

    Protected Shared Sub AddDisplayValidationControl(c As Control)
        SyncLock ms_DisplayValidationTimer
            ' Unlike the data queue, the display queue holds each control at most once.
            If ms_DisplayValidationControlList.Contains(c) Then Return
            ms_DisplayValidationControlList.Add(c)
            If Not ms_DisplayValidationTimer.Enabled Then
                ms_DisplayValidationTimer.Interval = 50
                ms_DisplayValidationTimer.Start()
            End If

        End SyncLock
    End Sub
    Protected Shared Sub RemoveDisplayValidationControl(c As Control)
        SyncLock ms_DisplayValidationTimer
            ms_DisplayValidationControlList.Remove(c)
        End SyncLock
    End Sub
    Private Shared Sub ms_DisplayValidationTimer_Tick(sender As Object, e As EventArgs) Handles ms_DisplayValidationTimer.Tick
        On Error Resume Next


        ' The busy flag is checked before the lock and again inside it, so a tick that arrives
        ' while a pass is running returns at once.
        If ms_busy_DisplayValidationTimer Then Return
        SyncLock ms_DisplayValidationTimer
            If ms_busy_DisplayValidationTimer Then Return


            If ms_DisplayValidationControlList.Count = 0 Then Return


            ms_busy_DisplayValidationTimer = True



            Dim dvcl() As Control


            dvcl = ms_DisplayValidationControlList.ToArray
            ms_DisplayValidationControlList.Clear()
            ' All queued controls are validated first, and only then is UpdateDisplay called for
            ' each of them.
            For Each c As Control In dvcl
                If Not c.Disposed Then
                    c.ValidateDisplay()
                End If
            Next

            For Each c As Control In dvcl
                If Not c.Disposed Then
                    c.UpdateDisplay()
                End If
            Next

            ms_busy_DisplayValidationTimer = False
        End SyncLock
    End Sub
    ''' <summary>
    ''' Drains the display queue synchronously; UpdateDisplay is not called here.
    ''' </summary>
    Public Shared Sub ValidateAllDisplay()
        SyncLock ms_DisplayValidationTimer
            Dim dvcl() As Control = ms_DisplayValidationControlList.ToArray
            ms_DisplayValidationControlList.Clear()
            For Each c As Control In dvcl
                If Not c.Disposed Then
                    c.ValidateDisplay()
                End If
            Next
        End SyncLock
    End Sub
    Public Shared Sub ValidateAllDisplay(rect As Rectangle)
        SyncLock ms_DisplayValidationTimer
            Dim dvcl() As Control = ms_DisplayValidationControlList.ToArray
            ms_DisplayValidationControlList.Clear()
            For Each c As Control In dvcl
                If Not c.Disposed Then
                    ' Only controls that intersect rect are validated now; the rest are put back
                    ' on the queue for a later tick.
                    If c.DrawingRectangle.IntersectsWith(rect) Then
                        Try
                            c.ValidateDisplay()
                        Catch
                        End Try
                    Else
                        If Not c.Disposed Then ms_DisplayValidationControlList.Add(c)
                    End If
                End If
            Next
        End SyncLock
    End Sub
    ''' <summary>
    ''' Marks the control dirty and queues it; the actual refresh happens in ValidateDisplay.
    ''' </summary>
    Public Sub InvalidateDisplay()
        m_RefreshNeeded = True
        AddDisplayValidationControl(Me)
        OnInvalidateDisplay()
    End Sub
    Public Sub InvalidateDisplay(rect As Rectangle)
        ' The list of extra areas is created lazily on the first rectangle invalidation.
        If m_invalidRects Is Nothing Then m_invalidRects = New List(Of Rectangle)
        m_RefreshNeeded = True
        AddDisplayValidationControl(Me)
        m_invalidRects.Add(rect)
        OnInvalidateDisplay()
    End Sub
    Protected Overridable Sub OnInvalidateDisplay()
    End Sub
    Public Sub ValidateDisplay()
        If m_Disposed Then Return
        ' m_RefreshingDisplay stops a nested call during Refresh from refreshing again.
        If m_RefreshNeeded AndAlso Not m_RefreshingDisplay Then

            m_RefreshingDisplay = True

            Try

                Refresh()

                Dim crect As Rectangle = Me.DrawingRectangle

                If Not (m_invalidRects Is Nothing) AndAlso m_invalidRects.Count > 0 Then
                    For Each ivrect As Rectangle In m_invalidRects
                        ' Areas inside the control's drawing rectangle are left to Refresh; any
                        ' other area is invalidated on the container's box.
                        If Not crect.Contains(ivrect) Then
                            Container.Box?.Invalidate(ivrect)
                        End If
                    Next
                    m_invalidRects.Clear()
                End If



            Finally
                ' Both flags are cleared even when Refresh throws, so a later InvalidateDisplay
                ' can queue the control again.
                m_RefreshingDisplay = False
                m_RefreshNeeded = False
            End Try

        End If
    End Sub
    Public Sub InvalidateData()
        m_InvalidData = True
        ' Before the control has appeared, only the flag is set; Appears checks it and queues the
        ' control at that point.
        If m_ControlInitState >= ControlInitState.Appeared Then
            AddDataValidationControl(Me)
            OnInvalidateData()
        End If

    End Sub
    Protected Overridable Sub OnInvalidateData()
    End Sub
    Public Sub ValidateData()
        ' m_RefreshingData stops recursion when OnRefreshData invalidates data again.
        If m_InvalidData AndAlso Not m_RefreshingData Then
            m_RefreshingData = True
            Try
                ' Disposal is checked before and after OnRefreshData because the refresh may
                ' dispose the control.
                If m_Disposed Then Return
                OnRefreshData()
                m_InvalidData = False
                If m_Disposed Then Return
                InvalidateDisplay()
            Catch ex As SessionException

                ' Session errors go to the caller; the data tick shows them to the user. Other
                ' errors are ignored.
                Throw

            Catch

            Finally
                ' The flag is cleared even on failure, so a failing refresh is not retried by
                ' every later call.
                m_InvalidData = False
                m_RefreshingData = False
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Refreshes synchronously and, unlike InvalidateData, does not depend on the init state.
    ''' </summary>
    Public Sub RefreshData()
        m_InvalidData = True
        OnInvalidateData()
        ValidateData()
    End Sub

    Public Overridable Sub OnRefreshData()
    End Sub


#End Region
#Region "CONTROL-LIFE"

    Friend Sub CallAppears()
        Appears(True)
    End Sub
    Public ReadOnly Property ControlInitState As ControlInitState
        Get
            Return m_ControlInitState
        End Get
    End Property
    Private Sub Appears(FirstTime As Boolean)
        ' On first appearance the state moves to Appearing, and the Finally moves it to Appeared
        ' even if OnAppear throws.
        If FirstTime AndAlso m_ControlInitState < ControlInitState.Appearing Then
            m_ControlInitState = ControlInitState.Appearing
        End If
        Try
            ' The OnAppear event and CallOnLayout run only once the host has its layout ready.
            If Container IsNot Nothing Then
                If Container.Host IsNot Nothing Then
                    If Container.Host.m_LayoutReady Then
                        Dim eargs As ControlEventArg = New ControlEventArg("OnAppear", Nothing)
                        eargs("First") = FirstTime
                        Container.RaiseControlEvent(Me, eargs)
                    End If
                End If
            End If

            If FirstTime Then
                ' On first appearance the control gets a resize notification with its current
                ' position and size.
                BeforeOnResize(m_Position, m_Size)
            End If
            OnAppear(FirstTime)

            If Container IsNot Nothing Then
                If Container.Host IsNot Nothing Then
                    If Container.Host.m_LayoutReady Then
                        CallOnLayout()
                    End If
                End If
            End If

        Finally
            If FirstTime AndAlso m_ControlInitState < ControlInitState.Appeared Then
                m_ControlInitState = ControlInitState.Appeared
            End If
        End Try

        ' Data invalidated before the control appeared is queued now that the state allows it.
        If m_InvalidData Then InvalidateData()
        If m_RefreshNeed Then
            InvalidateDisplay()
            m_RefreshNeed = False
        End If

    End Sub
    Private Sub Disappears()
        HideBalloons(Me)
        Container.RaiseControlEvent(Me, New ControlEventArg("OnDisappear", Nothing))
        OnDisappear()
        Try
            ' Exceptions from Hide handlers are ignored so they cannot stop the rest of the
            ' visibility processing.
            RaiseEvent Hide(Me)
        Catch
        End Try
    End Sub
    Protected Overridable Sub OnAppear(FirstTime As Boolean)

    End Sub
    Protected Overridable Sub OnDisappear()

    End Sub

    Friend Sub AddChildControl(c As Control)
        m_ChildCount += 1
        ' The array grows by one slot only when full, so its capacity can be larger than
        ' m_ChildCount: with two children and upper bound 1, a third child resizes it to 0..2.
        If m_Children.GetUpperBound(0) < m_ChildCount - 1 Then ReDim Preserve m_Children(m_ChildCount - 1)
        c.Parent = Me
        m_Children(m_ChildCount - 1) = c
    End Sub
    Friend Sub RemoveChildControl(c As Control)
        ' The new array is one slot shorter than the current capacity, and m_ChildCount is lowered
        ' without checking, so c must be a current child.
        Dim m_Children2(m_Children.GetUpperBound(0) - 1) As Control
        Dim n, n2 As Integer
        For n = 0 To m_ChildCount - 1
            If Not (m_Children(n) Is c) Then
                m_Children2(n2) = m_Children(n)
                n2 += 1
            End If
        Next
        m_ChildCount -= 1
        c.Parent = Nothing
        m_Children = m_Children2
    End Sub
#End Region
#Region "CELLS"
    Public Shared Function GenerateTableInfo(p As Page) As TableInfo
        Dim _TableInfo As New TableInfo
        For i As Integer = 0 To p.ControlCount - 1

            Dim c As Control = p(i)
            Dim h As String = c.LayoutHint
            ' Controls without a stored hint get one calculated as if Alt were not held.
            If h = "" Then h = c.CalculateLayoutHint(False)

            h = LayoutHintUncompress(h)
            _TableInfo.CreateControlCellInfo(h, c.Name, c.Position.Y, c.Size.Height, c)

        Next
        Return _TableInfo
    End Function
#End Region
#Region "TAB-INDEX"
    ''' <summary>
    ''' Collects into HT every control connected to this one through chains of near neighbours. Each
    ''' control found is searched again from its own rectangle, so HT ends up holding the whole
    ''' cluster, this control included.
    ''' </summary>
    Friend Sub FindNeighbours(HT As Hashtable, Optional Ctrls() As Control = Nothing)
        If Not HT.ContainsKey(Me) Then HT.Add(Me, Me)

        Dim R As Rectangle

        Dim dx, dy As Integer

        dy = m_SmallControlDistance + 1
        dx = m_SmallControlDistance + 1

        ' The search area is the control's rectangle widened by m_SmallControlDistance + 1 on
        ' every side, e.g. with distance 4 a 20x20 control at (10,10) searches (5,5,30,30).
        R = New Rectangle(Position.X - dx, Position.Y - dy, Size.Width + 2 * dx, Size.Height + 2 * dy)

        Dim i As Integer
        Dim c1() As Control
        ' Candidates are the given controls, else the parent's children, else the controls on the
        ' control's page.
        If Ctrls Is Nothing Then
            If m_Parent IsNot Nothing Then
                ReDim c1(m_Parent.m_ChildCount - 1)
                For i = 0 To m_Parent.m_ChildCount - 1
                    c1(i) = m_Parent.m_Children(i)
                Next
            Else
                Dim p As Page
                If TypeOf Me.Container Is Container Then
                    p = CType(Me.Container, Container).m_Pages(PageIndex)
                Else
                    p = Me.Container.Page
                End If
                ReDim c1(p.ControlCount - 1)

                For i = 0 To p.ControlCount - 1
                    c1(i) = p(i)
                Next
            End If
        Else
            c1 = Ctrls
        End If
        For i = 0 To c1.GetUpperBound(0)
            If Not HT.ContainsKey(c1(i)) Then
                If c1(i).Rect.IntersectsWith(R) Then
                    HT.Add(c1(i), c1(i))
                    ' The same candidate array is passed on, so the whole search stays within one
                    ' set of controls.
                    c1(i).FindNeighbours(HT, c1)
                End If
            End If
        Next
    End Sub
    Public Shared Sub SetTabs(AllCtrls As Hashtable, ContainerHeight As Integer)
        Dim e As DictionaryEntry

        ' A single control gets tab index 1; an empty set needs no work.
        If AllCtrls.Count = 1 Then
            For Each e In AllCtrls
                CType(e.Value, Control).TabIndex = 1
                Return
            Next
        ElseIf AllCtrls.Count = 0 Then
            Return
        End If
        ' Room for 501 clusters; the arrays are trimmed to the real count after grouping.
        Dim GroupConts((500)) As Hashtable

        Dim GroupRects((500)) As Rectangle
        Dim GroupTopYs((500)) As Long
        Dim i As Integer
        Dim TabNr As Integer


        Dim AllCons(AllCtrls.Count - 1) As Control
        For Each e In AllCtrls
            AllCons(i) = CType(e.Value, Control)
            i += 1
        Next

        Dim n As Integer
        While AllCtrls.Count > 0
            GroupConts(n) = New Hashtable
            ' Exits at once, leaving e as the first remaining entry, which seeds the next cluster.
            For Each e In AllCtrls
                Exit For
            Next
            CType(e.Value, Control).FindNeighbours(GroupConts(n), AllCons)
            Dim First As Boolean = True
            For Each e In GroupConts(n)
                ' Every member of the cluster is removed from the work set, so the loop ends once
                ' each control belongs to a cluster.
                AllCtrls.Remove(e.Value)
                If First Then
                    GroupRects(n) = CType(e.Value, Control).Rect
                    First = False
                Else
                    GroupRects(n) = Rectangle.Union(GroupRects(n), CType(e.Value, Control).Rect)
                End If
            Next
            ' The sort key ranks clusters by left X first and top Y second. For distance 4 and
            ' height 400, a cluster at (8,20) scores 800+5 = 805 and one at (0,300) scores 75, so
            ' the left cluster comes first even though it is lower.
            GroupTopYs(n) = CLng(GroupRects(n).X * ContainerHeight / m_SmallControlDistance + GroupRects(n).Y / m_SmallControlDistance)
            n += 1


        End While

        ReDim Preserve GroupConts(n - 1)
        ReDim Preserve GroupTopYs(n - 1)
        ReDim Preserve GroupRects(n - 1)

        ' Sorts the clusters together with their keys, so GroupConts ends up in tab order.
        Array.Sort(GroupTopYs, GroupConts)

        For i = 0 To n - 1
            ' Clusters get their tab indexes in sorted order, sharing the TabNr counter that
            ' starts at 0.
            SetTabInGroup(GroupConts(i), TabNr)
        Next

    End Sub

#End Region

End Class
End Namespace
