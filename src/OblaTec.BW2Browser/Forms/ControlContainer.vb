' Hosts a page of custom-drawn controls on a picture box and routes paint, mouse, drag-and-drop
' and tooltip events to them. In edit mode it also lets the user add, move, resize and
' rubber-band-select those controls, with snapping to vertical glue lines and to horizontal
' positions near other controls. Moving and sizing work through temporary picture boxes
' ("movers"): StartMoving or StartSizing creates them, MouseMove updates them, and EndMoving
' copies the result back and disposes them. The layout is saved to and read from a versioned
' binary stream, and can instead point to a stored pattern, chosen either by GUID or from a
' business property's value. Hover and mouse-down state sit in shared fields so that nested
' containers agree on which control the mouse is over.
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Xml
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Skin
Imports OblaTec.BW2Browser.Tools

Namespace Forms
    ''' <summary>
    ''' Implements the edit-property contract so a property editor can fill and push values through
    ''' the Friend edit methods. The IDisposable implementation only forwards to the Friend Dispose.
    ''' </summary>
    Public Class ControlContainer
        Implements BW2Browser.Controls.Design.IEditable
        Implements IDisposable
        ''' <summary>
        ''' Holds every child control. Counting, indexing, painting, hit-testing and serialization
        ''' all go through this page, so it must exist from construction until OnDispose.
        ''' </summary>
        Private m_Page As Page

        ''' <summary>
        ''' Set when the layout came from a stored pattern; Nothing means the container owns its
        ''' layout. Because it is WithEvents, a Changed event on the pattern reloads it through
        ''' m_Pattern_Changed.
        ''' </summary>
        Friend WithEvents m_Pattern As PatternInfo

        ''' <summary>
        ''' The WinForms surface that everything is drawn on. Dispose and m_Box_Disposed set it to
        ''' Nothing, which is why almost every member checks it first.
        ''' </summary>
        Private WithEvents m_Box As BW2PictureBox

        ''' <summary>
        ''' Die überhaupt UNTERSTE MousOver Control, da ein Control ja in einem
        ''' anderen liegen kann, kann es passieren, daß wenn das erste schon
        ''' aktiv ist der Mous direkt auf dem Inneren Control kommt und somit nicht 
        ''' das Over hier geändert wird.
        ''' </summary>
        ''' <remarks></remarks>
        Friend Shared m_MouseOverContainer As ControlContainer

        ''' <summary>
        ''' Sentinel for m_lastpos. After a drag starts, drops or leaves, the next DragOver always
        ''' sees a different position and re-evaluates its target.
        ''' </summary>
        Private Shared InvalidPoint As New Point(-1, -1)
        ''' <summary>
        ''' Handle under the pointer, set by the hover logic in MouseMove. MouseDown reads it to
        ''' choose sizing over moving, and the sizing branch of MouseMove reads it to decide which
        ''' edges follow the pointer.
        ''' </summary>
        Private m_SizeDirection As SizingDirection

        ''' <summary>
        ''' True from StartSizing until EndMoving. While it is set, BoxOnPaint skips the control
        ''' that a mover is drawing.
        ''' </summary>
        Friend m_ControlSizing As Boolean

        Protected m_ControlMoving As Boolean
        ''' <summary>
        ''' Pointer position minus the top-left of m_MovingRect at drag start. Subtracting it from
        ''' each later pointer position keeps the grab point under the cursor.
        ''' </summary>
        Private m_MovingOffset As Point
        ''' <summary>
        ''' While moving, the union of all dragged controls' drawing rectangles. While sizing, the
        ''' live rectangle being resized.
        ''' </summary>
        Private m_MovingRect As Rectangle

        ''' <summary>
        ''' Parallel arrays indexed by mover slot: the mover box, its offset from the group's
        ''' top-left, its original size, its left and right glue tags, and the two Y values of the
        ''' horizontal snap marker. StartMoving and StartSizing resize all of them together, and
        ''' EndMoving empties them.
        ''' </summary>
        Private m_Movers() As PictureBox = New PictureBox() {}
        Private m_Offsets() As Point = New Point() {}
        Private m_MoversSizes() As Size = New Size() {}
        Private m_MoversGlueHintsLeft() As String = New String() {}
        Private m_MoversGlueHintsRight() As String = New String() {}
        ''' <summary>
        ''' Zero means no horizontal snap marker. A negative value marks a snap to the top border,
        ''' drawn as a dashed line at its absolute value.
        ''' </summary>
        Private m_MoversY1Snap() As Integer = New Integer() {}
        Private m_MoversY2Snap() As Integer = New Integer() {}
        ''' <summary>
        ''' Number of filled mover slots. Loops over movers must use this count, not the array
        ''' bounds.
        ''' </summary>
        Private m_MoverCount As Integer
        ''' <summary>
        ''' Maps each mover box back to the control it stands for. It is also how IsMoving and
        ''' BoxOnPaint tell which controls are being dragged.
        ''' </summary>
        Private m_MoverToControl As Hashtable

        Private m_Editmode As Boolean

        Private m_Cursor As Cursor

        ''' <summary>
        ''' Screen position of the cursor when the edit context menu opened. Add(ControlType)
        ''' converts it to client coordinates to place the new control there.
        ''' </summary>
        Friend m_PopUpPosition As Point
        ''' <summary>
        ''' Name of the business property whose value selects a pattern dynamically. Empty means no
        ''' dynamic pattern.
        ''' </summary>
        Private m_PatternSourcePropertyName As String = ""
        ''' <summary>
        ''' Name of the pattern to pick among the patterns found for the item ID taken from the
        ''' source property.
        ''' </summary>
        Protected m_PatternSourcePatternName As String = ""

#Region " SourceProeprty oder SQLReplaces "

        ''' <summary>
        ''' One search and replace pair applied by ReplaceSQL. The pairs are persisted with a
        ''' pattern reference from layout version 3 on.
        ''' </summary>
        Protected Structure SQLReplace
            Dim FromVal As String
            Dim ToVal As String
        End Structure

        ''' <summary>
        ''' WithEvents so that binding it subscribes to Changed and each value change reloads the
        ''' dynamic pattern. Setting it to Nothing detaches that handler.
        ''' </summary>
        Protected WithEvents m_PatternSourceProperty As BusinessObjects.BusinessProperty
        Protected m_SQLReplace() As SQLReplace = New SQLReplace() {}
#End Region

        ''' <summary>
        ''' eventuell veränderte Control
        ''' </summary>
        ''' <remarks></remarks>
        Friend m_MenuSelectedControl As Control

        ''' <summary>
        ''' Control über welchem sich der Maus befindet
        ''' </summary>
        ''' <remarks></remarks>
        Friend Shared m_MouseOverControl As Control
        ''' <summary>
        ''' Shared, so it holds across nested containers. It is the control that took the last
        ''' MouseDown, so it keeps getting MouseMove while the pointer is elsewhere, and it gets the
        ''' matching MouseUp.
        ''' </summary>
        Private Shared m_MouseDownControl As Control

        ''' <summary>
        ''' gilt global, da mehrere ControlContainer verschachtelt sein können
        ''' </summary>
        ''' <remarks></remarks>
        Friend Shared m_MouseDown As Boolean

        ''' <summary>
        ''' Set while the layout is written as pattern content. OnGetLayoutStream then writes the
        ''' page itself instead of a pattern reference, and ExportLayout exports the page instead of
        ''' a pattern element.
        ''' </summary>
        Friend m_PatternSaving As Boolean
        ''' <summary>
        ''' Set while CopyFrom reloads this container from another container's serialized layout.
        ''' </summary>
        Friend m_LoadingPattern As Boolean

        ''' <summary>
        ''' Guards the resize handler against re-entry when resizing the children or BoxOnResize
        ''' resizes the box again.
        ''' </summary>
        Private m_InBoxResize As Boolean
        ''' <summary>
        ''' Changes the four border widths and makes the paint handler draw a shadow-and-sun frame.
        ''' </summary>
        Private m_Draw3DBorder As Boolean

        ''' <summary>
        ''' anbindung für datenaustausch und so weiter und so fort
        ''' </summary>
        ''' <remarks></remarks>
        Private m_Host As FormHost

        ''' <summary>
        ''' Used as the business item only when there is no FormHost. It is set together with the
        ''' data provider by SetExtItem.
        ''' </summary>
        Friend m_ExtItem As BusinessObjects.BusinessItem
        Friend m_ExtContainerDataProvider As IControlDataProvider

        ''' <summary>
        ''' Two tooltips: one for item or parameter based tips and one for plain text. Each
        ''' activation hides the other so only one is visible.
        ''' </summary>
        Private m_BIToolTip As New Infos.Tooltip.Tooltip()
        Private m_ToolTip As New Infos.Tooltip.SimpleTooltip()
        Protected m_Disposed As Boolean
        ''' <summary>
        ''' Set when a control has just been placed from the toolbox and is being sized by the same
        ''' drag. MouseUp uses it to raise the new control above the controls it overlaps.
        ''' </summary>
        Private m_AddingControl As Boolean

        Public ReadOnly Property WinControl As System.Windows.Forms.Control
            Get
                Return m_Box
            End Get
        End Property

        ''' <summary>
        ''' Raised through RaiseControlEvent only once the host's layout is ready, or through
        ''' RaisePreLayoutControlEvent whenever a host exists.
        ''' </summary>
        Friend Event ControlEvent(ByVal sender As Control, ByVal e As ControlEventArg)

        Public Event Resize()

        Friend Event EnterEditmode()

        Friend Event LeaveEditmode()

        Private m_App As Application

        Private WithEvents m_Portal As Portal
        ''' <summary>
        ''' Availability flags. They are edited through EditPropertyChanged and persisted from
        ''' layout version 4 on.
        ''' </summary>
        Protected m_AvailablePlattform As Boolean = True
        Protected m_AvailableWeb As Boolean = True
        Private m_Skin As ISkin = BW2Skin.Instance

        Public ReadOnly Property Skin() As ISkin
            Get
                Return Me.m_Skin
            End Get
        End Property

        ''' <summary>
        ''' App must not be Nothing, because its Portal is read at once and bound WithEvents for
        ''' style and translation changes. The page gets the fixed key "page1". Both tooltips wait
        ''' 500 ms before appearing, and the item tooltip waits 400 ms before reshowing.
        ''' </summary>
        Public Sub New(ByVal Box As BW2PictureBox, ByVal Host As FormHost, ByVal App As Application)
            Me.m_Box = Box
            Me.m_Host = Host
            Me.m_App = App
            Me.m_Portal = Me.m_App.Portal
            Me.m_Page = New Page(Me)
            Me.m_Page.m_Key = "page1"

            Me.m_ToolTip.InitialDelay = 500
            Me.m_ToolTip.AutoPopDelay = 0
            Me.m_ToolTip.ReshowDelay = 0
            Me.m_BIToolTip.InitialDelay = 500
            Me.m_BIToolTip.AutoPopDelay = 0
            Me.m_BIToolTip.ReshowDelay = 400
            Me.m_BIToolTip.Padding = New System.Windows.Forms.Padding(4)
            Me.m_BIToolTip.Anchor = TooltipComponent.AnchorStyle.Right
        End Sub

        ''' <summary>
        ''' The item serves as both business item and data provider. BusinessItem,
        ''' ControlDataProvider and GetForm use it only while m_Host is Nothing.
        ''' </summary>
        Public Sub SetExtItem(ByVal item As BusinessObjects.BusinessItem)
            Me.m_ExtItem = item
            Me.m_ExtContainerDataProvider = item
        End Sub

        ''' <summary>
        ''' m_Disposed makes repeated calls return at once. On Error Resume Next keeps a failure in
        ''' OnDispose from stopping the box release. m_Box is cleared before the box is handed to
        ''' DisposeControlLater, so m_Box_Disposed finds Nothing and does nothing.
        ''' </summary>
        Friend Sub Dispose()
            If Me.m_Disposed Then Exit Sub
            Me.m_Disposed = True

            On Error Resume Next
            Me.OnDispose()
            If Me.m_Box IsNot Nothing Then
                Dim donedisposing As PictureBox
                donedisposing = Me.m_Box
                Me.m_Box = Nothing
                Application.CurrentInstance.DisposeControlLater(donedisposing)
            End If
        End Sub

        Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
            Me.Dispose()
        End Sub

        ''' <summary>
        ''' Releases references. Setting the WithEvents fields (m_Portal, m_Pattern,
        ''' m_PatternSourceProperty) to Nothing also detaches their handlers, so style, translation
        ''' and pattern events stop reaching this object. Errors are ignored so every step is
        ''' attempted.
        ''' </summary>
        Protected Overridable Sub OnDispose()
            On Error Resume Next

            Me.m_Page.Dispose()
            Me.m_Page = Nothing
            Me.m_Portal = Nothing
            Me.m_App = Nothing
            Me.m_BIToolTip.Dispose()
            Me.m_BIToolTip = Nothing
            Me.m_DragDropStarted = Nothing
            Me.m_DragOver = Nothing
            Me.m_ExtItem = Nothing
            Me.m_ExtContainerDataProvider = Nothing
            Me.m_Host = Nothing
            If Me.m_htGlue IsNot Nothing Then
                Me.m_htGlue.Clear()
                Me.m_htGlue = Nothing
            End If
            Me.m_MenuSelectedControl = Nothing
            Me.m_MoversSizes = Nothing
            If Me.m_MoverToControl IsNot Nothing Then
                Me.m_MoverToControl.Clear()
                Me.m_MoverToControl = Nothing
            End If
            Me.m_Pattern = Nothing
            Me.m_PatternSourceProperty = Nothing
            Me.m_SQLReplace = Nothing
            Me.m_Skin = Nothing
            Me.m_ToolTip.Dispose()
            Me.m_ToolTip = Nothing
        End Sub

        ''' <summary>
        ''' Replaces this container's layout with another container's current layout through
        ''' OnCopyFrom.
        ''' </summary>
        Friend Sub CopyFrom(ByVal c As ControlContainer)
            Me.OnCopyFrom(c)
        End Sub

        ''' <summary>
        ''' Acts only when both containers show the same pattern. The source is serialized with
        ''' m_PatternSaving set, so the stream holds its page content rather than a pattern
        ''' reference. The control names here are deregistered first so the recreated controls can
        ''' register the same names again, and a failure to deregister one name is ignored.
        ''' </summary>
        Protected Overridable Sub OnCopyFrom(ByVal c As ControlContainer)
            If Me.Pattern IsNot Nothing AndAlso c.Pattern IsNot Nothing Then
                If c.PatternGUID = Me.PatternGUID Then
                    Dim MS As MemoryStream
                    Dim MSW As BinaryWriter
                    Dim MSR As BinaryReader
                    Dim i As Integer

                    MS = New MemoryStream()
                    MSW = New BinaryWriter(MS)
                    c.m_PatternSaving = True
                    c.GetLayoutStream(MSW)
                    c.m_PatternSaving = False
                    MS.Seek(0, SeekOrigin.Begin)
                    MSR = New BinaryReader(MS)
                    For i = 0 To Me.ControlCount - 1
                        Try
                            Me.Host.DeRegisterName(Me.Control(i).Name)
                        Catch
                        End Try
                    Next i
                    Me.m_LoadingPattern = True
                    Me.SetLayoutStream(MSR)
                    Me.m_LoadingPattern = False
                    MSR.Close()
                    MSW.Close()
                    MS.Close()
                End If
            End If
        End Sub

        Public ReadOnly Property AvailableInWeb() As Boolean
            Get
                Return Me.m_AvailableWeb
            End Get
        End Property

        Public ReadOnly Property AvailableInPlattform() As Boolean
            Get
                Return Me.m_AvailablePlattform
            End Get
        End Property

        ''' <summary>
        ''' Inner left margin: 3 with the 3D border, else 2. The other three margins are 1 or 0.
        ''' GetRectangle, the move and resize clamps and the snapping code all subtract these.
        ''' </summary>
        Public Overridable ReadOnly Property LeftBorder() As Integer
            Get
                If Me.m_Draw3DBorder Then
                    Return 3
                Else
                    Return 2
                End If
            End Get
        End Property

        Public Overridable ReadOnly Property UpperBorder() As Integer
            Get
                If Me.m_Draw3DBorder Then
                    Return 1
                Else
                    Return 0
                End If
            End Get
        End Property

        Public Overridable ReadOnly Property RightBorder() As Integer
            Get
                If Me.m_Draw3DBorder Then
                    Return 1
                Else
                    Return 0
                End If
            End Get
        End Property

        Public Overridable ReadOnly Property LowerBorder() As Integer
            Get
                If Me.m_Draw3DBorder Then
                    Return 1
                Else
                    Return 0
                End If
            End Get
        End Property

        ''' <summary>
        ''' Height of a band at the top that the page's rows area takes. It is 0 here; overrides
        ''' reserve space. Control positions are page coordinates, and box coordinates add this
        ''' value to Y.
        ''' </summary>
        Public Overridable ReadOnly Property PageRowsAreaHeight() As Integer
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Returns 0 once the box has been released, so callers never have to check for a null box.
        ''' </summary>
        Public ReadOnly Property Width() As Integer
            Get
                If Me.m_Box Is Nothing Then
                    Return 0
                Else
                    Return Me.m_Box.Width
                End If
            End Get
        End Property

        Public ReadOnly Property Height() As Integer
            Get
                If Me.m_Box Is Nothing Then
                    Return 0
                Else
                    Return Me.m_Box.Height
                End If
            End Get
        End Property

        Public Sub Focus()
            If Me.m_Box IsNot Nothing Then Me.m_Box.Focus()
        End Sub

#Region " Type Content "
        ''' <summary>
        ''' Returns an empty GUID here; overrides supply the item the property editor should edit.
        ''' </summary>
        Public Overridable Function GetEditItemGUID() As String Implements BW2Browser.Controls.Design.IEditable.GetEditItemGUID
            Return ""
        End Function

        ''' <summary>
        ''' Joins the pairs as From[{,}]To and separates pairs with [{;}]. For example (a→b),(c→d)
        ''' gives "a[{,}]b[{;}]c[{,}]d". With no pairs the loop never runs and the result stays
        ''' Nothing.
        ''' </summary>
        Protected Property SQLReplaceString() As String
            Get
                Dim i As Integer
                Dim s As String

                For i = 0 To Me.m_SQLReplace.GetUpperBound(0)
                    If i > 0 Then s &= "[{;}]"
                    s &= Me.m_SQLReplace(i).FromVal & "[{,}]" & Me.m_SQLReplace(i).ToVal
                Next i

                Return s
            End Get

            Set(ByVal Value As String)
                Dim strVal() As String
                Dim i As Integer
                Dim aParams() As String
                Dim k As Integer

                ' Keeps only pieces that split into exactly two parts, at least one of them
                ' non-empty. k counts the kept pairs. For "a[{,}]b[{;}]junk" one pair is kept, and
                ' the final ReDim to k-1 shrinks the array to one entry, or to an empty array when
                ' none is kept.
                strVal = Split(Value, "[{;}]")
                ReDim Me.m_SQLReplace(strVal.GetUpperBound(0))
                For i = 0 To strVal.GetUpperBound(0)
                    aParams = Split(strVal(i), "[{,}]")
                    If aParams.Length = 2 Then
                        If aParams(0) <> "" OrElse aParams(1) <> "" Then
                            Me.m_SQLReplace(k).FromVal = aParams(0)
                            Me.m_SQLReplace(k).ToVal = aParams(1)
                            k += 1
                        End If
                    End If
                Next i

                ReDim Preserve Me.m_SQLReplace(k - 1)
            End Set
        End Property

        ''' <summary>
        ''' Applies the pairs in array order, each on the output of the one before. With (x→y) then
        ''' (y→z), "x" becomes "z".
        ''' </summary>
        Public Function ReplaceSQL(ByVal s As String) As String
            Dim i As Integer

            For i = 0 To Me.m_SQLReplace.GetUpperBound(0)
                s = Replace(s, Me.m_SQLReplace(i).FromVal, Me.m_SQLReplace(i).ToVal)
            Next i

            Return s
        End Function

        Friend Property PatternSourcePatternName() As String
            Get
                Return Me.m_PatternSourcePatternName
            End Get
            Set(ByVal Value As String)
                Me.m_PatternSourcePatternName = Value
            End Set
        End Property

        ''' <summary>
        ''' Patterns, Werden je nach ID des Businesobject ItemID eingestellt.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Property PatternSourcePropertyName() As String
            Get
                Return Me.m_PatternSourcePropertyName
            End Get

            Set(ByVal Value As String)
                If Value <> Me.m_PatternSourcePropertyName Then
                    If Value <> "" AndAlso Me.BusinessItem.Properties.Exists(Value) Then
                        Me.m_PatternSourceProperty = Me.BusinessItem.Properties(Value)
                        Me.m_PatternSourcePropertyName = Value
                    Else
                        Me.m_PatternSourcePropertyName = ""
                        Me.m_PatternSourceProperty = Nothing
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Each change of the source property's value can select another pattern, so the dynamic
        ''' pattern is reloaded.
        ''' </summary>
        Private Sub m_PatternSourceProperty_AfterChange(ByVal sender As BusinessObjects.BusinessProperty, ByVal OldValue As Object) Handles m_PatternSourceProperty.Changed
            Me.LoadDynamicPattern()
        End Sub
#End Region

        ''' <summary>
        ''' Wired to each child's Resize in OnAdd. The ByRef size is trimmed so the bottom edge
        ''' stays above the lower border. With a client height of 100, no 3D border and a control at
        ''' Y=80 asking for height 30, the height becomes 20.
        ''' </summary>
        Protected Overridable Sub OnControlResize(ByVal sender As Control, ByRef Position As Point, ByRef Size As Size)
            If Position.Y + Size.Height > Me.m_Box.ClientSize.Height - Me.LowerBorder Then Size.Height = Me.m_Box.ClientSize.Height - Me.LowerBorder - Position.Y
        End Sub

        ''' <summary>
        ''' Wired to each child's Move. The ByRef position is pushed up instead of the size being
        ''' cut. With the same numbers, Y becomes 100-30=70.
        ''' </summary>
        Protected Overridable Sub OnControlMove(ByVal sender As Control, ByRef Position As Point, ByRef Size As Size)
            If Me.m_Box IsNot Nothing Then
                If Position.Y + Size.Height > Me.m_Box.ClientSize.Height - Me.LowerBorder Then Position.Y = Me.m_Box.ClientSize.Height - Me.LowerBorder - Size.Height
            End If
        End Sub

        ''' <summary>
        ''' Control events wait until the host has finished laying out, so handlers do not run
        ''' against half-built layouts. Without a host they are always raised.
        ''' </summary>
        Public Sub RaiseControlEvent(ByVal sender As Control, ByVal e As ControlEventArg)
            If Me.Host Is Nothing OrElse Me.Host.m_LayoutReady Then
                RaiseEvent ControlEvent(sender, e)
            End If
        End Sub

        Public Sub RaisePreLayoutControlEvent(ByVal sender As Control, ByVal e As ControlEventArg)
            If Me.Host IsNot Nothing Then
                RaiseEvent ControlEvent(sender, e)
            End If
        End Sub

        Public Property Page() As Page
            <System.Diagnostics.DebuggerStepThrough()> _
            Get
                Return Me.m_Page
            End Get

            Set(ByVal Value As Page)
                Me.m_Page = Value
            End Set
        End Property

        Public Sub Add(ByVal c As Control)
            Me.OnAdd(c)
        End Sub

        ''' <summary>
        ''' Adds the control to the page and wires the bottom-edge clamps. OnRemove has to unhook
        ''' the same two handlers with the same AddressOf targets.
        ''' </summary>
        Protected Overridable Sub OnAdd(ByVal c As Control)
            Me.m_Page.Add(c)
            AddHandler c.Move, AddressOf Me.OnControlMove
            AddHandler c.Resize, AddressOf Me.OnControlResize
            c.Refresh()
        End Sub

        ''' <summary>
        ''' Creates a control by type name at the position the last edit popup opened and gives it
        ''' its preferred size, which also becomes its original size. Any failure, including an
        ''' unknown type, returns Nothing instead of throwing.
        ''' </summary>
        Public Function Add(ByVal ControlType As String) As Control
            Dim c As Control

            Try
                c = Me.App.Controls.CreateInstance(ControlType, Me)
                c.Position = Me.m_Box.PointToClient(Me.m_PopUpPosition)
                c.Size = c.GetPreferredSize()
                c.OriginalSize = c.GetPreferredSize()
                Me.Add(c)
                Return c
            Catch
            End Try
            Return Nothing
        End Function

        Public Sub Remove(ByVal c As Control)
            Me.OnRemove(c)
        End Sub

        ''' <summary>
        ''' Does nothing without a host. The control's rectangle is invalidated before the control
        ''' is disposed, because the rectangle is read from it. Glue lines are rebuilt afterwards,
        ''' since the removed control's layout hint may have added some.
        ''' </summary>
        Protected Overridable Sub OnRemove(ByVal c As Control)
            If Me.m_Host IsNot Nothing Then
                Me.m_Host.DeRegisterName(c.Name)
                Me.m_Page.Remove(c)

                RemoveHandler c.Move, AddressOf Me.OnControlMove
                RemoveHandler c.Resize, AddressOf Me.OnControlResize

                Me.Refresh(c.Rect)

                Dim name As String = c.Name

                c.Dispose()
                c = Nothing
                Me.UpdateGlueLines()
            End If
        End Sub

        ''' <summary>
        ''' Refresh repaints the whole box at once. The overload below only invalidates the given
        ''' region for a later paint.
        ''' </summary>
        Public Sub Refresh()
            If Me.m_Box IsNot Nothing Then Me.m_Box.Refresh()
        End Sub

        Public Sub Refresh(ByVal ClipRect As Rectangle)
            If Me.m_Box IsNot Nothing Then Me.m_Box.Invalidate(ClipRect)
        End Sub

        ''' <summary>
        ''' Lets subclasses recompute their layout through BoxOnResize before the repaint.
        ''' </summary>
        Public Sub Redraw()
            Me.BoxOnResize()
            Me.Refresh()
        End Sub

        ''' <summary>
        ''' Returns Nothing until the box has a parent, so callers must check the result.
        ''' </summary>
        Public Function CreateGraphics() As Graphics
            If Me.m_Box IsNot Nothing AndAlso Me.m_Box.Parent IsNot Nothing Then
                Return Me.m_Box.CreateGraphics()
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Child WinForms controls are hosted directly on the box, above the painted surface.
        ''' </summary>
        Public Sub AddBox(ByVal Box As System.Windows.Forms.Control)
            If Me.m_Box IsNot Nothing Then Me.m_Box.Controls.Add(Box)
        End Sub

        Public Sub RemoveBox(ByVal Box As System.Windows.Forms.PictureBox)
            If Box IsNot Nothing AndAlso Me.m_Box IsNot Nothing Then Me.m_Box.Controls.Remove(Box)
        End Sub

        Public Sub RemoveBox(ByVal Box As System.Windows.Forms.TextBox)
            If Box IsNot Nothing AndAlso Me.m_Box IsNot Nothing Then Me.m_Box.Controls.Remove(Box)
        End Sub

        Public Sub RemoveBox(ByVal Box As System.Windows.Forms.Control)
            If Box IsNot Nothing AndAlso Me.m_Box IsNot Nothing Then Me.m_Box.Controls.Remove(Box)
        End Sub

        ''' <summary>
        ''' Without a box the getter falls through and returns the default Color.
        ''' </summary>
        Public ReadOnly Property Backcolor() As Color
            <System.Diagnostics.DebuggerStepThrough()> _
            Get
                If Me.m_Box IsNot Nothing Then Return Me.m_Box.BackColor
            End Get
        End Property

        Public ReadOnly Property Host() As FormHost
            <System.Diagnostics.DebuggerStepThrough()> _
            Get
                Return Me.m_Host
            End Get
        End Property

        Public ReadOnly Property Pattern() As PatternInfo
            <System.Diagnostics.DebuggerStepThrough()> _
            Get
                Return Me.m_Pattern
            End Get
        End Property

        ''' <summary>
        ''' A hosted container reads data through its FormHost. A free-standing one uses the
        ''' provider given to SetExtItem.
        ''' </summary>
        Public Overridable ReadOnly Property ControlDataProvider() As IControlDataProvider
            Get
                If Me.m_Host Is Nothing Then
                    Return Me.m_ExtContainerDataProvider
                Else
                    Return Me.m_Host.ControlDataProvider
                End If
            End Get
        End Property

        Public Overridable ReadOnly Property BusinessItem() As BusinessObjects.BusinessItem
            <System.Diagnostics.DebuggerStepThrough()> _
            Get
                If Me.m_Host Is Nothing Then
                    Return Me.m_ExtItem
                Else
                    Return Me.m_Host.BusinessItem
                End If
            End Get
        End Property

        ''' <summary>
        ''' A free-standing container finds its form through the external item's host, and returns
        ''' Nothing when that chain is broken.
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough()> _
        Public Overridable Function GetForm() As System.Windows.Forms.Form
            If Me.m_Host Is Nothing Then
                If Me.m_ExtItem IsNot Nothing AndAlso Me.m_ExtItem.Host IsNot Nothing Then
                    Return Me.m_ExtItem.Host.GetForm
                Else
                    Return Nothing
                End If
            Else
                Return Me.m_Host.GetForm
            End If
        End Function

        ''' <summary>
        ''' Without a box the getter returns the default Point and the setter is ignored.
        ''' </summary>
        Friend Property Position() As Point
            <System.Diagnostics.DebuggerStepThrough()> _
            Get
                If Me.m_Box IsNot Nothing Then Return Me.m_Box.Location
            End Get

            <System.Diagnostics.DebuggerStepThrough()> _
            Set(ByVal Value As Point)
                If Me.m_Box IsNot Nothing Then Me.m_Box.Location = Value
            End Set
        End Property

        Public Property Draw3DBorder() As Boolean
            Get
                Return Me.m_Draw3DBorder
            End Get
            Set(ByVal Value As Boolean)
                Me.m_Draw3DBorder = Value
            End Set
        End Property

        Public ReadOnly Property Box() As PictureBox
            <System.Diagnostics.DebuggerStepThrough()> _
            Get
                Return Me.m_Box
            End Get
        End Property

        Friend Property Cursor() As Cursor
            <System.Diagnostics.DebuggerStepThrough()> _
            Get
                Return Me.m_Cursor
            End Get

            <System.Diagnostics.DebuggerStepThrough()> _
            Set(ByVal Value As Cursor)
                ' Nothing is mapped to the default cursor, so Value is never Nothing after this
                ' line. The test then reduces to "no cursor stored yet, or a different one", so an
                ' unchanged cursor leaves the box alone.
                If Value Is Nothing Then Value = System.Windows.Forms.Cursors.Default
                If Me.m_Cursor Is Nothing And Value IsNot Nothing OrElse Not Me.m_Cursor.Equals(Value) Then
                    Me.m_Cursor = Value
                    Me.SetBoxCursor()
                End If
            End Set
        End Property

        ''' <summary>
        ''' A non-default container cursor always wins. Otherwise the hovered control chain is
        ''' followed through m_MouseOverChild to the innermost hovered child, and that child's own
        ''' cursor is shown, or the default when it has none.
        ''' </summary>
        Friend Sub SetBoxCursor()
            If Me.m_Box IsNot Nothing Then
                If Me.m_Cursor Is Nothing OrElse Me.m_Cursor.Equals(System.Windows.Forms.Cursors.Default) Then
                    Dim lastc As Control
                    Dim ac As Control

                    lastc = m_MouseOverControl
                    While lastc IsNot Nothing
                        ac = lastc.m_MouseOverChild
                        If ac IsNot Nothing Then
                            lastc = ac
                        Else
                            Exit While
                        End If
                    End While

                    If lastc IsNot Nothing Then
                        If lastc.m_Cursor Is Nothing OrElse lastc.m_Cursor.Equals(System.Windows.Forms.Cursors.Default) Then
                            Me.m_Box.Cursor = System.Windows.Forms.Cursors.Default
                        Else
                            Me.m_Box.Cursor = lastc.m_Cursor
                        End If
                    Else
                        Me.m_Box.Cursor = System.Windows.Forms.Cursors.Default
                    End If
                Else
                    Me.m_Box.Cursor = Me.m_Cursor
                End If
            End If
        End Sub

        Public ReadOnly Property App() As Application
            <System.Diagnostics.DebuggerStepThrough()> _
            Get
                Return Me.m_App
            End Get
        End Property

        ''' <summary>
        ''' If the focused control lives in this container, focus is released first. Clearing stops
        ''' if the setter left focus set. It also stops when deactivating the host chain throws.
        ''' After that the page is emptied and the box erased to its back color. The pattern is
        ''' forgotten even if erasing fails.
        ''' </summary>
        Public Overridable Sub Clear()
            If FormHost.FocusControl IsNot Nothing AndAlso FormHost.FocusControl.Container Is Me Then
                FormHost.FocusControl = Nothing
                If FormHost.FocusControl IsNot Nothing Then Exit Sub
            End If

            Try
                Me.Host.DeActivateChain()
            Catch
                Exit Sub
            End Try

            Me.m_Page.Clear()

            Try
                If Me.m_Box IsNot Nothing AndAlso Me.m_Box.IsHandleCreated Then
                    Dim g As Graphics
                    g = Me.m_Box.CreateGraphics()
                    If g IsNot Nothing Then
                        Try
                            g.Clear(Me.m_Box.BackColor)
                        Finally
                            g.Dispose()
                        End Try
                    End If
                End If
            Catch
            Finally
                Me.m_Pattern = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Inner area without borders and without the rows band. With a 200x100 client and no 3D
        ''' border this is (2,0,198,100); with the 3D border it is (3,1,196,98). Without a box it
        ''' returns an empty Rectangle.
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough()> _
        Public Function GetRectangle() As Rectangle
            If Me.m_Box IsNot Nothing Then Return New Rectangle(Me.LeftBorder, Me.UpperBorder, Me.m_Box.ClientSize.Width - Me.RightBorder - Me.LeftBorder, Me.m_Box.ClientSize.Height - Me.LowerBorder - Me.UpperBorder - Me.PageRowsAreaHeight)
        End Function

#Region " Edit "
        ''' <summary>
        ''' Writes the two availability flags into the edit item, then lets subclasses add their own
        ''' properties.
        ''' </summary>
        Friend Sub FillEditProperties(ByRef EditItem As BusinessObjects.BusinessItem)
            EditItem.Properties("AvailablePlattform").Value = Me.m_AvailablePlattform
            EditItem.Properties("AvailableWeb").Value = Me.m_AvailableWeb

            Me.OnFillEditProperties(EditItem)
        End Sub

        Private Sub IEditable_FillEditProperties(ByRef EditItem As BusinessObjects.BusinessItem) Implements BW2Browser.Controls.Design.IEditable.FillEditProperties
            Me.FillEditProperties(EditItem)
        End Sub

        Protected Overridable Sub OnFillEditProperties(ByRef EditItem As BusinessObjects.BusinessItem)
        End Sub

        ''' <summary>
        ''' The platform flag also affects visibility, so CheckVisibility runs before the redraw.
        ''' The web flag only needs a redraw. Every other name, including X and Width, goes to the
        ''' subclass hook.
        ''' </summary>
        Friend Sub EditPropertyChanged(ByRef EditItem As BusinessObjects.BusinessItem, ByVal Name As String, ByVal NewValue As Object)
            Select Case Name
                Case "AvailablePlattform"
                    Me.m_AvailablePlattform = CBool(NewValue)
                    Me.CheckVisibility()
                    Me.Redraw()
                Case "AvailableWeb"
                    Me.m_AvailableWeb = CBool(NewValue)
                    Me.Redraw()
                Case "X", "Width"
                    Me.OnEditPropertyChanged(EditItem, Name, NewValue)
                Case Else
                    Me.OnEditPropertyChanged(EditItem, Name, NewValue)
            End Select
        End Sub

        Private Sub IEditable_EditPropertyChanged(ByRef EditItem As BusinessObjects.BusinessItem, ByVal Name As String, ByVal NewValue As Object) Implements BW2Browser.Controls.Design.IEditable.EditPropertyChanged
            Me.EditPropertyChanged(EditItem, Name, NewValue)
        End Sub

        Protected Overridable Sub OnEditPropertyChanged(ByRef EditItem As BusinessObjects.BusinessItem, ByVal Name As String, ByVal NewValue As Object)
        End Sub

        Friend Sub EditControlEvent(ByRef EditItem As BusinessObjects.BusinessItem, ByVal sender As Control, ByVal e As ControlEventArg)
            Me.OnEditControlEvent(EditItem, sender, e)
        End Sub

        Private Sub IEditable_EditControlEvent(ByRef EditItem As BusinessObjects.BusinessItem, ByVal sender As Control, ByVal e As ControlEventArg) Implements BW2Browser.Controls.Design.IEditable.EditControlEvent
            Me.EditControlEvent(EditItem, sender, e)
        End Sub

        Protected Overridable Sub OnEditControlEvent(ByRef EditItem As BusinessObjects.BusinessItem, ByVal sender As Control, ByVal e As ControlEventArg)
        End Sub
#End Region

        ''' <summary>
        ''' Vertical glue lines, as GlueInfo values, used for horizontal snapping and drawn in edit
        ''' mode. When the list is empty, MouseMove treats glue as blocked and snapping stops.
        ''' </summary>
        Private m_htGlue As New SortedList
        ''' <summary>
        ''' Set only for the length of a MouseMove call and cleared in its Finally block.
        ''' </summary>
        Friend m_needRecalcAnchor As Boolean = False
        ''' <summary>
        ''' Glue lines exist only when at least one control has a layout hint, so a layout without
        ''' hints never snaps. The fixed lines come from the inner rectangle, then each control's
        ''' uncompressed hint adds its own. The numeric arguments are read by AddGlue.
        ''' </summary>
        Public Sub UpdateGlueLines()
            Dim ra As Rectangle
            Dim i As Integer
            Dim anyghinten As Boolean

            Me.m_htGlue.Clear()
            anyghinten = False
            For i = 0 To Me.ControlCount - 1
                If Me.Control(i).LayoutHint <> "" Then
                    anyghinten = True
                    Exit For
                End If
            Next i

            If anyghinten Then
                ra = Me.GetRectangle()
                Forms.Control.AddGlue(Me.m_htGlue, ra, "L", -1, 0, 0)
                Forms.Control.AddGlue(Me.m_htGlue, ra, "LI", -1, 0, 0)
                Forms.Control.AddGlue(Me.m_htGlue, ra, "LR", -1, 0, 0)
                Forms.Control.AddGlue(Me.m_htGlue, ra, "RL", -1, 0, 0)
                Forms.Control.AddGlue(Me.m_htGlue, ra, "RI", -1, 0, 0)
                Forms.Control.AddGlue(Me.m_htGlue, ra, "R", 0, 0, 0)
                Forms.Control.AddGlue(Me.m_htGlue, ra, "LM", -1, 10, 0)
                Forms.Control.AddGlue(Me.m_htGlue, ra, "RM", -1, 10, 0)

                For i = 0 To Me.ControlCount - 1
                    Dim hint As String
                    hint = Me.Control(i).LayoutHint
                    If hint <> "" Then
                        hint = Forms.Control.LayoutHintUncompress(hint)
                        Forms.Control.AddGlue(Me.m_htGlue, ra, hint, -1, 1, 2)
                    End If
                Next i
            End If
        End Sub

        ''' <summary>
        ''' Draws the horizontal snap markers of the movers in magenta, then every glue line
        ''' labelled with its display text. A positive Y1 gives a full-width line. When Y2 differs,
        ''' vertical ticks are drawn 6 px left and 5 px right of the control, and also at its thirds
        ''' when it is wider than 50 px.
        ''' </summary>
        Private Sub DrawGlueLine(ByVal g As Graphics)
            If g IsNot Nothing Then
                Dim r As Rectangle
                Dim dashedPen, dkpStart, VLinePen, dkpTest As Pen
                Dim i As Integer

                r = Me.GetRectangle()
                ' GetRectangle leaves out the rows band, so its top is shifted down here. Later
                ' the rectangle grows by 5 px at each end so the glue lines overshoot the content.
                r.Y += Me.PageRowsAreaHeight

                With Pens.Blue
                End With
                dashedPen = New Pen(Color.Blue)
                dkpStart = New Pen(Color.Blue)
                dkpTest = New Pen(Color.DarkGreen)
                VLinePen = New Pen(Color.Magenta)
                For i = 0 To Me.m_MoversY1Snap.GetUpperBound(0)
                    If Me.m_MoversY1Snap(i) <> 0 Then
                        Dim mc As Control
                        Dim y2, startY, x As Integer
                        mc = CType(Me.m_MoverToControl(Me.m_Movers(i)), Control)
                        y2 = Me.m_MoversY2Snap(i)
                        startY = Me.m_MoversY1Snap(i)
                        If startY < 0 Then 'lm rm used top border as reference
                            startY = -startY
                            VLinePen.DashStyle = Drawing2D.DashStyle.Dash
                            g.DrawLine(VLinePen, 0, startY - 1, Me.Width, startY - 1)
                            VLinePen.DashStyle = Drawing2D.DashStyle.Solid
                        Else
                            g.DrawLine(VLinePen, 0, startY, Me.Width, startY)
                            If y2 <> startY Then
                                x = mc.Position.X - 6
                                g.DrawLine(VLinePen, x - 2, y2, x + 2, y2)
                                g.DrawLine(VLinePen, x, startY, x, y2 - 1)
                                x = mc.Position.X + mc.Size.Width + 5
                                g.DrawLine(VLinePen, x - 2, y2, x + 2, y2)
                                g.DrawLine(VLinePen, x, startY, x, y2 - 1)

                                If mc.Size.Width > 50 Then
                                    x = mc.Position.X + mc.Size.Width \ 3
                                    g.DrawLine(VLinePen, x - 2, y2 - 1, x + 2, y2 - 1)
                                    g.DrawLine(VLinePen, x, startY, x, y2 - 1)
                                    x = mc.Position.X + mc.Size.Width * 2 \ 3
                                    g.DrawLine(VLinePen, x - 2, y2 - 1, x + 2, y2 - 1)
                                    g.DrawLine(VLinePen, x, startY, x, y2 - 1)
                                End If
                            End If
                        End If
                    End If
                Next i
                VLinePen.Dispose()
                Dim fTest As New Font(Me.App.CurrentStyle.FontName, 6.0!, FontStyle.Regular)
                Try
                    r.Y -= 5
                    r.Height += 10
                    dashedPen.DashStyle = Drawing2D.DashStyle.Dash
                    dkpStart.StartCap = Drawing2D.LineCap.ArrowAnchor
                    dkpStart.EndCap = Drawing2D.LineCap.ArrowAnchor

                    dkpTest.DashStyle = Drawing2D.DashStyle.Dash
                    ' Each label ends 4 px left of its line and is raised 8 px per glue level
                    ' above the bottom. For gi.X=100, a 30 px label and level 2, the text starts
                    ' at x=66 and y=r.Bottom-20. Glue with the Abs flag is drawn dashed dark green
                    ' with a connector from RelativeX; other glue is dashed blue.
                    For Each de As DictionaryEntry In Me.m_htGlue
                        Dim x, xp, y As Integer
                        Dim gi As Control.GlueInfo = CType(de.Value, Control.GlueInfo)
                        Dim DisplayTextLen As Integer
                        x = gi.X
                        xp = x + gi.PaintOffset
                        y = r.Bottom - 4
                        'Anzeige

                        DisplayTextLen = CInt(g.MeasureString(gi.DisplayText, fTest).Width)
                        x -= (DisplayTextLen + 4)
                        y -= (8 * gi.Level)
                        If gi.Abs Then
                            g.DrawLine(System.Drawing.Pens.DarkGreen, gi.RelativeX, y, gi.X, y)
                        End If

                        If gi.Abs Then
                            g.DrawString(gi.DisplayText, fTest, Brushes.DarkGreen, x, y)
                            g.DrawLine(dkpTest, xp, r.Y, xp, r.Bottom)
                        Else
                            g.DrawString(gi.DisplayText, fTest, Brushes.Blue, x, y)
                            g.DrawLine(dashedPen, xp, r.Y, xp, r.Bottom)
                        End If
                    Next de
                Finally
                    dashedPen.Dispose()
                    dkpStart.Dispose()
                    dkpTest.Dispose()
                    fTest.Dispose()
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Paint order: the pattern frame, then the controls, then glue lines (only for an expanded
        ''' Container), the 3D border, selection handles, the pattern code and the rubber band.
        ''' Exceptions are swallowed so a failing control does not break the paint cycle.
        ''' </summary>
        Private Sub m_Box_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles m_Box.Paint
            Dim ed As Boolean

            Try
                ' A container whose layout comes from a pattern gets a 6 px yellow hatched band on
                ' all four sides in edit mode. The top and bottom bands span the full width, and
                ' the side bands fill the Height-12 between them.
                If Not (TypeOf Me Is Container) AndAlso Me.Editmode AndAlso Me.m_Pattern IsNot Nothing Then
                    Dim diagbrsh As _
                    New System.Drawing.Drawing2D.HatchBrush(System.Drawing.Drawing2D.HatchStyle.DarkDownwardDiagonal, _
                                                            System.Drawing.Color.Yellow, Me.Box.BackColor)
                    Dim pattmarkersize As Integer = 6
                    Dim pattmarkerrect As New System.Drawing.Rectangle(0, Me.Box.Size.Height - pattmarkersize, _
                                                                       Me.Box.Size.Width, pattmarkersize)
                    e.Graphics.FillRectangle(diagbrsh, pattmarkerrect)
                    pattmarkerrect = New System.Drawing.Rectangle(0, 0, Me.Box.Size.Width, pattmarkersize)
                    e.Graphics.FillRectangle(diagbrsh, pattmarkerrect)
                    pattmarkerrect = New System.Drawing.Rectangle(0, pattmarkersize, pattmarkersize, _
                                                           Me.Box.Size.Height - (2 * pattmarkersize))
                    e.Graphics.FillRectangle(diagbrsh, pattmarkerrect)
                    pattmarkerrect = New System.Drawing.Rectangle(Me.Box.Size.Width - pattmarkersize, pattmarkersize, _
                                                                pattmarkersize, Me.Box.Size.Height - (2 * pattmarkersize))
                    e.Graphics.FillRectangle(diagbrsh, pattmarkerrect)
                    diagbrsh.Dispose()
                End If

                Me.BoxOnPaint(e.Graphics, e.ClipRectangle)

                ed = False
                If TypeOf Me Is Container Then
                    ed = (CType(Me, Container).Expanded)
                End If

                If Me.Editmode AndAlso Me.m_htGlue.Count > 0 Then
                    If ed Then
                        Me.DrawGlueLine(e.Graphics)
                    End If
                End If

                ' Shadow color on the left and top edges and highlight color on the bottom and
                ' right edges, so the area looks sunken.
                If Me.m_Draw3DBorder Then
                    Dim p As Pen

                    p = New Pen(Drawing.GetShadowColor(Me.m_Box.BackColor))
                    e.Graphics.DrawLines(p, New Point() {New Point(0, Me.m_Box.ClientSize.Height), New Point(0, 0), New Point(Me.m_Box.ClientSize.Width, 0)})
                    p.Dispose()

                    p = New Pen(Drawing.GetSunColor(Me.m_Box.BackColor))
                    e.Graphics.DrawLines(p, New Point() {New Point(0, Me.m_Box.ClientSize.Height - 1), New Point(Me.m_Box.ClientSize.Width - 1, Me.m_Box.ClientSize.Height - 1), New Point(Me.m_Box.ClientSize.Width - 1, 0)})
                    p.Dispose()
                End If

                ' Eight squares of MoverSize mark the corners and edge midpoints of a selected
                ' container. With a 120x60 client and m=6, the middle-left square starts at
                ' y=CInt(30-3)=27.
                If Me.m_Editmode Then
                    If FormHost.SelectedControl Is Me Then
                        Dim m As Integer
                        Dim p As Pen

                        m = Me.App.CurrentStyle.Metrics.MoverSize
                        p = New Pen(Me.App.CurrentStyle.Colors.GetColor("Mover"))

                        e.Graphics.DrawRectangle(p, 0, 0, m - 1, m - 1)
                        e.Graphics.DrawRectangle(p, 0, Me.m_Box.ClientSize.Height - m, m - 1, m - 1)
                        e.Graphics.DrawRectangle(p, Me.m_Box.ClientSize.Width - m, Me.m_Box.ClientSize.Height - m, m - 1, m - 1)
                        e.Graphics.DrawRectangle(p, Me.m_Box.ClientSize.Width - m, 0, m - 1, m - 1)

                        e.Graphics.DrawRectangle(p, 0, CInt(Me.m_Box.ClientSize.Height / 2 - m / 2), m - 1, m - 1)
                        e.Graphics.DrawRectangle(p, Me.m_Box.ClientSize.Width - m, CInt(Me.m_Box.ClientSize.Height / 2 - m / 2), m - 1, m - 1)
                        e.Graphics.DrawRectangle(p, CInt(Me.m_Box.ClientSize.Width / 2 - m / 2), 0, m - 1, m - 1)
                        e.Graphics.DrawRectangle(p, CInt(Me.m_Box.ClientSize.Width / 2 - m / 2), Me.m_Box.ClientSize.Height - m, m - 1, m - 1)

                        p.Dispose()
                    End If

                    ' The pattern code is drawn right-aligned 7 px from the right edge and 15 px
                    ' above the bottom, so it sits inside the hatched frame.
                    If Not (TypeOf Me Is Container) AndAlso Me.m_Pattern IsNot Nothing Then
                        Dim f As Font

                        f = New Font(Me.App.CurrentStyle.FontName, 8.0!, FontStyle.Regular)
                        Dim id As Integer = CInt(e.Graphics.MeasureString(Me.m_Pattern.Code, f).Width)
                        e.Graphics.DrawString(Me.m_Pattern.Code, f, Brushes.Red, Me.Box.ClientSize.Width - id - 7, Me.Box.ClientSize.Height - 15)
                        f.Dispose()
                    End If

                    If Me.m_SelectFrameActive Then
                        Dim p As New Pen(Color.Red)
                        p.DashPattern = New Single() {3, 2}
                        e.Graphics.DrawRectangle(p, Me.GetSelectionRectangle)
                        p.Dispose()
                    End If
                End If
            Catch
            End Try
        End Sub
        ''' <summary>
        ''' Orders the two corners, since the drag may go in any direction. A start of (50,40) and
        ''' an end of (10,70) give the rectangle (10,40,40,30).
        ''' </summary>
        Private Function GetSelectionRectangle() As Rectangle
            'rechteck ermitteln, das "korrekt" ist
            Dim leftrighttop, rightleftbottom As Point

            If Me.m_SelectFrameStart.X < Me.m_SelectFrameEnd.X Then
                leftrighttop.X = Me.m_SelectFrameStart.X
                rightleftbottom.X = Me.m_SelectFrameEnd.X
            Else
                leftrighttop.X = Me.m_SelectFrameEnd.X
                rightleftbottom.X = Me.m_SelectFrameStart.X
            End If
            If Me.m_SelectFrameStart.Y < Me.m_SelectFrameEnd.Y Then
                leftrighttop.Y = Me.m_SelectFrameStart.Y
                rightleftbottom.Y = Me.m_SelectFrameEnd.Y
            Else
                leftrighttop.Y = Me.m_SelectFrameEnd.Y
                rightleftbottom.Y = Me.m_SelectFrameStart.Y
            End If
            Return New Rectangle(leftrighttop, _
                                 New Size(rightleftbottom.X - leftrighttop.X, _
                                          rightleftbottom.Y - leftrighttop.Y))
        End Function

        ''' <summary>
        ''' Methode damit Layout manuell aufgerufen werden Kann für zB Try/Catch
        ''' </summary>
        ''' <param name="g"></param>
        ''' <remarks></remarks>
        Friend Sub CallPaint(ByVal g As Graphics)
            Me.BoxOnPaint(g, New Rectangle(0, 0, Me.m_Box.ClientSize.Width, Me.m_Box.ClientSize.Height))
        End Sub

        ''' <summary>
        ''' Controls are painted in page order, so later ones draw over earlier ones. While moving
        ''' or sizing, controls that have a mover are skipped because their mover draws them. Hidden
        ''' controls are still painted in edit mode so they can be picked.
        ''' </summary>
        Protected Overridable Sub BoxOnPaint(ByVal g As Graphics, ByVal ClipRectangle As Rectangle)
            Dim i As Integer
            Dim skipIt As Boolean
            For i = 0 To Me.m_Page.ControlCount - 1
                If Me.m_Editmode Then
                    skipIt = False
                    If Me.m_ControlMoving OrElse Me.m_ControlSizing Then
                        If Me.m_MoverToControl.ContainsValue(Me.m_Page.Control(i)) Then skipIt = True
                    End If
                End If
                If Me.m_Page.Control(i).DrawingRectangle.IntersectsWith(ClipRectangle) AndAlso Not skipIt Then
                    If Me.m_Page.Control(i).Visible OrElse Me.m_Editmode Then
                        Me.m_Page.Control(i).Paint(g)
                    End If
                End If

            Next i
        End Sub

        ''' <summary>
        ''' The menu is shared by the whole application, so any container's click closes a menu
        ''' opened by another one.
        ''' </summary>
        Public Sub HideMenu()
            'hides all the menues of All browser containers
            Try
                If Application.m_Menu IsNot Nothing Then Application.m_Menu.Hide()
            Catch : End Try
        End Sub

        ''' <summary>
        ''' Recorded on each MouseDown so DoubleClick can act only for the left button.
        ''' </summary>
        Private m_lastmousebutton As MouseButtons
        ''' <summary>
        ''' Brings the host form forward, hit-tests and updates hover before branching on edit mode
        ''' and button. The second click of a double click returns early and leaves the DoubleClick
        ''' event to do the work. Exceptions are swallowed, but the Update and the menu hiding after
        ''' them still run.
        ''' </summary>
        Private Sub m_Box_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles m_Box.MouseDown
            If Me.m_Box IsNot Nothing Then
                Dim doHideMenu As Boolean = True
                Try
                    Dim f As System.Windows.Forms.Form
                    If Me.Host IsNot Nothing Then
                        f = Me.Host.GetForm
                    End If
                    If f IsNot Nothing Then
                        f.BringToFront()
                        f.Activate()
                    End If
                    Me.m_lastmousebutton = e.Button

                    Dim mc As Control
                    Dim y2 As Integer
                    mc = Me.FindMouseOver(e.X, e.Y)
                    Me.SetMouseOver(mc)
                    ' Converts the box Y into page coordinates by removing the rows band, as
                    ' control positions expect.
                    y2 = e.Y - Me.PageRowsAreaHeight

                    If e.Clicks > 1 Then
                        If Not Me.m_Editmode AndAlso e.Button = MouseButtons.Left Then
                            'eigentlich kommen wir nie hierher, weil wir schon beim ersten Click reinspringen
                        End If
                        Exit Sub
                    Else

                        m_MouseDown = True

                        If Me.m_Editmode Then
                            FormHost.FocusControl = Me.Host
                        End If

                        ' If a previous drag never got its MouseUp, it is committed here before
                        ' the new press is handled.
                        If Me.m_ControlMoving Then Me.EndMoving()

                        If e.Button = MouseButtons.Left Then
                            If Me.m_Editmode Then
                                ' With a control chosen in the toolbox, a click creates it at the
                                ' pointer with the minimum size and starts sizing it at once, so
                                ' the same drag sets its size. The pending choice is cleared first
                                ' so only one control is created.
                                If FormHost.ControlToAdd <> "" Then
                                    If Me.App.Controls.NameExists(FormHost.ControlToAdd) Then
                                        Dim c As Control
                                        Dim sd As SizingDirection

                                        c = Me.App.Controls.CreateInstance(FormHost.ControlToAdd, Me)
                                        FormHost.ControlToAdd = ""
                                        Me.Add(c)
                                        c.Position = New Point(e.X, e.Y)
                                        c.Size = New Size(Me.App.CurrentStyle.Metrics.MinControlSize, Me.App.CurrentStyle.Metrics.MinControlSize)
                                        c.OriginalSize = c.GetPreferredSize()

                                        ' Builds the flag value: horizontal gives Right (2),
                                        ' vertical adds Bottom (8), so both give RightBottom (10)
                                        ' and vertical alone gives Bottom.
                                        If c.SizeableHorizontal Then sd = SizingDirection.Right
                                        If c.SizeableVertical Then sd += SizingDirection.Bottom

                                        If sd = SizingDirection.Right Then
                                            Me.Cursor = Cursors.SizeWE
                                        ElseIf sd = SizingDirection.Bottom Then
                                            Me.Cursor = Cursors.SizeNS
                                        ElseIf sd = SizingDirection.RightBottom Then
                                            Me.Cursor = Cursors.SizeNWSE
                                        End If

                                        FormHost.SelectedControl = c
                                        If m_MouseDown Then
                                            Me.m_SizeDirection = sd
                                            Me.m_AddingControl = True
                                            Me.StartSizing()
                                        End If
                                    Else
                                        Throw New Exception("no such control known ... (really)")
                                    End If
                                Else
                                    ' When a group (Page) is selected and one of its members is
                                    ' clicked without the Control key, the whole group is moved
                                    ' instead of that control being selected.
                                    If TypeOf FormHost.SelectedControl Is Page AndAlso CType(FormHost.SelectedControl, Page).Contains(mc) AndAlso Not BW2Form.ControlPressed Then
                                        Me.StartMoving(e.X, e.Y)
                                    ElseIf Not mc Is Nothing Then
                                        FormHost.SelectedControl = mc
                                        If m_MouseDown Then
                                            Dim i As Integer
                                            For i = 0 To mc.Container.ControlCount - 1
                                                If mc.Container.Control(i).m_Z > mc.m_Z Then mc.Container.Control(i).m_Z += 1
                                            Next i
                                            mc.m_Z = 0
                                            ' A handle found by the last MouseMove starts sizing;
                                            ' otherwise a press on a control starts moving it.
                                            If Me.m_SizeDirection > 0 Then
                                                Try
                                                    Me.StartSizing()
                                                Catch : End Try
                                            Else
                                                If TypeOf FormHost.SelectedControl Is Control Then Me.StartMoving(e.X, e.Y)
                                            End If
                                        End If
                                    Else
                                        ' A press on empty space selects the container and arms
                                        ' the rubber band. MouseMove only shows it after the
                                        ' threshold is passed.
                                        FormHost.SelectedControl = Me
                                        Me.m_SelectFrameEnabled = True
                                        Me.m_SelectFrameStart = New Point(e.X, e.Y)
                                    End If
                                End If
                            Else
                                ' Outside edit mode the press goes to the control in its own
                                ' coordinates: X relative to its drawing rectangle, Y relative to
                                ' its page position. The control is then remembered for later
                                ' moves and the MouseUp. A press on empty space clears focus.
                                If Not mc Is Nothing Then
                                    mc.MouseDown(e.X - mc.DrawingRectangle.X, y2 - mc.Position.Y, MouseButtons.Left)
                                    m_MouseDownControl = mc
                                Else
                                    Try
                                        FormHost.FocusControl = Nothing
                                        If Me.Host IsNot Nothing Then Me.Host.ActiveControl = Nothing
                                    Catch
                                    End Try
                                End If
                            End If
                        ElseIf e.Button = MouseButtons.Right Then
                            ' In edit mode the context menu depends on what is under the pointer.
                            ' Empty space offers clipboard entries. A member of the selected group
                            ' also offers order and format entries and is kept in
                            ' m_MenuSelectedControl. Any other control is selected and offers
                            ' order and layout entries. The add entries always follow, and pattern
                            ' entries only when a container is selected.
                            Dim l As New MenuBar()

                            If Me.m_Editmode Then
                                Dim m As Menus

                                m = Me.Host.EditItem.Menus

                                If mc Is Nothing Then
                                    FormHost.SelectedControl = Me
                                    l.Add(m.Item("Clipboard").GetChildren)
                                    l.AddSeparator()
                                Else
                                    If TypeOf FormHost.SelectedControl Is Page AndAlso CType(FormHost.SelectedControl, Page).Contains(mc) Then
                                        Me.m_MenuSelectedControl = mc
                                        l.Add(m.Item("Clipboard").GetChildren)
                                        l.AddSeparator()
                                        l.Add(m.Item("Order"))
                                        l.Add(m.Item("Format"))
                                        l.AddSeparator()
                                    Else
                                        FormHost.SelectedControl = mc
                                        l.Add(m.Item("Clipboard").GetChildren)
                                        l.AddSeparator()
                                        l.Add(m.Item("Order"))
                                        l.Add(m.Item("Layout"))
                                        l.AddSeparator()
                                    End If
                                End If
                                l.Add(m.Item("AddControl").Item("AddControlTreeGrid"))
                                l.Add(m.Item("AddControl").Item("AddControlInputControl"))
                                l.Add(m.Item("AddControl").Item("AddControlButton"))

                                l.AddSeparator()
                                l.Add(m.Item("AddControl"))
                                If TypeOf FormHost.SelectedControl Is ControlContainer Then
                                    l.AddSeparator()
                                    l.Add(m.Item("Pattern"))
                                End If
                                ' The popup just shown must not be closed by the HideMenu call at
                                ' the end of this handler.
                                doHideMenu = False
                                Me.ShowPopUpEditmode(l)
                            ElseIf Not mc Is Nothing Then
                                mc.MouseDown(e.X - mc.Position.X, y2 - mc.Position.Y, MouseButtons.Right)
                                m_MouseDownControl = mc
                            Else
                                'im runtime new kontext menu
                                If Me.Host IsNot Nothing Then Me.Host.ShowMyMenu()
                            End If
                        Else
                            If mc IsNot Nothing Then
                                mc.MouseDown(e.X - mc.Position.X, y2 - mc.Position.Y, e.Button)
                                m_MouseDownControl = mc
                            End If
                        End If
                    End If

                    ' The subclass hook sees only presses that hit no child control.
                    If mc Is Nothing Then Me.BoxOnMouseDown(e.X, e.Y, e.Button)
                Catch ex As Exception
                End Try
                If Me.m_Box IsNot Nothing Then
                    Try
                        ' Forces any pending repaint to happen before the handler returns, so the
                        ' feedback is immediate.
                        Me.m_Box.Update()
                    Catch : End Try

                End If
                If doHideMenu Then Me.HideMenu()
            End If
        End Sub

        ''' <summary>
        ''' Sizing uses a single mover for the selected control, which must be a Control. The live
        ''' rectangle starts as that control's drawing rectangle.
        ''' </summary>
        Private Sub StartSizing()
            Me.m_MovingRect = CType(FormHost.SelectedControl, Control).DrawingRectangle

            ReDim Me.m_Movers(0), Me.m_Offsets(0), Me.m_MoversSizes(0), Me.m_MoversY1Snap(0), Me.m_MoversY2Snap(0), Me.m_MoversGlueHintsLeft(0), Me.m_MoversGlueHintsRight(0)
            Me.m_MoverCount = 0

            Me.m_MoverToControl = New Hashtable()
            Me.SetMover(CType(FormHost.SelectedControl, Control))

            Me.m_ControlSizing = True
        End Sub

        ''' <summary>
        ''' Shifts the graphics by the control's negative page position plus the rows band, so the
        ''' control's own Paint lands at the mover's origin. A control at (40,30) with a band of 20
        ''' is translated by (-40,-50), matching the mover placed at (40,50).
        ''' </summary>
        Private Sub MoversPaint(ByVal sender As Object, ByVal e As PaintEventArgs)
            Dim c As Control
            Try
                c = CType(Me.m_MoverToControl(sender), Control)
                e.Graphics.TranslateTransform(-c.Position.X, -c.Position.Y - Me.PageRowsAreaHeight)
                c.Paint(e.Graphics)
                e.Graphics.ResetTransform()
            Catch : End Try

        End Sub
        ''' <summary>
        ''' Starts a drag for one control or for every control of a selected group. Each control's
        ''' offset from the group's top-left is kept so the group moves as one, and the grab offset
        ''' keeps the pointer at the same spot. An empty group starts nothing.
        ''' </summary>
        Private Sub StartMoving(ByVal x As Integer, ByVal y As Integer)
            Dim i As Integer

            If TypeOf FormHost.SelectedControl Is Control Then
                ReDim Me.m_Movers(0), Me.m_Offsets(0), Me.m_MoversSizes(0), Me.m_MoversY1Snap(0), Me.m_MoversY2Snap(0), Me.m_MoversGlueHintsLeft(0), Me.m_MoversGlueHintsRight(0)
                Me.m_MoverCount = 0

                Me.m_MoverToControl = New Hashtable()
                Me.m_MovingRect = CType(FormHost.SelectedControl, Control).DrawingRectangle
                Me.SetMover(CType(FormHost.SelectedControl, Control))
            ElseIf TypeOf FormHost.SelectedControl Is Page Then
                Dim p As Page

                p = CType(FormHost.SelectedControl, Page)
                If p.ControlCount >= 1 Then
                    ReDim Me.m_Movers(p.ControlCount() - 1), Me.m_Offsets(p.ControlCount() - 1), Me.m_MoversSizes(p.ControlCount() - 1),
                        Me.m_MoversY1Snap(p.ControlCount() - 1), Me.m_MoversY2Snap(p.ControlCount() - 1),
                            Me.m_MoversGlueHintsLeft(p.ControlCount() - 1), Me.m_MoversGlueHintsRight(p.ControlCount() - 1)
                    Me.m_MoverCount = 0

                    Me.m_MoverToControl = New Hashtable()
                    ' Starts from the first control's rectangle. SetMover then unions in each
                    ' control's drawing rectangle to get the group bounds.
                    Me.m_MovingRect = p.Control(0).Rect
                    For i = 0 To p.ControlCount - 1
                        Me.SetMover(p.Control(i))
                    Next i
                    For i = 0 To p.ControlCount - 1
                        Me.m_Offsets(i) = New Point(p.Control(i).Position.X - Me.m_MovingRect.Left, p.Control(i).Position.Y - Me.m_MovingRect.Top)
                    Next i
                Else
                    Exit Sub
                End If
            End If

            Me.m_MovingOffset = New Point(x - Me.m_MovingRect.Left, y - Me.m_MovingRect.Top)
            Me.m_ControlMoving = True

            Me.Cursor = Cursors.Hand
        End Sub
        ''' <summary>
        ''' Copies each mover's location (minus the rows band) and size back to its control. A new
        ''' layout hint "left;X2;right" is written only when glue is active and both edges got a
        ''' tag. Each control's own repainting is turned back on and its mover is disposed. The
        ''' state is then reset, glue rebuilt and the box repainted.
        ''' </summary>
        Private Sub EndMoving()
            Dim i As Integer
            Dim mc As Control

            For i = 0 To Me.m_MoverCount - 1
                mc = CType(Me.m_MoverToControl(Me.m_Movers(i)), Control)
                mc.Position = New Point(Me.m_Movers(i).Location.X, Me.m_Movers(i).Location.Y - mc.Container.PageRowsAreaHeight)
                mc.Size = Me.m_Movers(i).Size
                If Me.m_htGlue.Count > 0 AndAlso Me.m_MoversGlueHintsLeft(i) <> "" AndAlso Me.m_MoversGlueHintsRight(i) <> "" Then
                    mc.LayoutHint = Me.m_MoversGlueHintsLeft(i) & ";X2;" & Me.m_MoversGlueHintsRight(i)
                End If
                mc.InhibitRefreshPaint = False
                RemoveHandler Me.m_Movers(i).Paint, AddressOf Me.MoversPaint
                Me.m_Box.Controls.Remove(Me.m_Movers(i))
                Me.m_Movers(i).Dispose()
                Me.m_Movers(i) = Nothing
            Next i
            ReDim Me.m_Movers(-1), Me.m_Offsets(-1), Me.m_MoversSizes(-1), Me.m_MoversY1Snap(-1), Me.m_MoversY2Snap(-1), Me.m_MoversGlueHintsLeft(-1), Me.m_MoversGlueHintsRight(-1)
            Me.m_MoverCount = 0
            Me.m_MoverToControl = Nothing

            Me.m_ControlMoving = False
            Me.m_ControlSizing = False
            Me.UpdateGlueLines()
            Me.Refresh()
        End Sub

        ''' <summary>
        ''' The caller must have sized the arrays; this fills the next slot. The mover is added as a
        ''' child of the box so it floats over the painted surface. The control stops repainting
        ''' itself until EndMoving lets it again.
        ''' </summary>
        Private Sub SetMover(ByVal c As Control)
            Me.m_MoverCount += 1
            Me.m_Movers(Me.m_MoverCount - 1) = New BW2PictureBox()
            Me.m_Movers(Me.m_MoverCount - 1).Location = New Point(c.Position.X, c.Position.Y + Me.PageRowsAreaHeight)
            Me.m_Movers(Me.m_MoverCount - 1).Size = c.Size
            Me.m_MoversSizes(Me.m_MoverCount - 1) = c.Size
            Me.m_MoversY1Snap(Me.m_MoverCount - 1) = 0
            Me.m_MoversY2Snap(Me.m_MoverCount - 1) = 0
            Me.m_MoverToControl.Add(Me.m_Movers(Me.m_MoverCount - 1), c)
            Me.m_Box.Controls.Add(Me.m_Movers(Me.m_MoverCount - 1))
            Me.m_MovingRect = Rectangle.Union(Me.m_MovingRect, c.DrawingRectangle)
            c.InhibitRefreshPaint = True
            AddHandler Me.m_Movers(Me.m_MoverCount - 1).Paint, AddressOf Me.MoversPaint
        End Sub

        ''' <summary>
        ''' Returns the first page control, in page order, whose drawing rectangle holds the point
        ''' and that is visible or in edit mode. That control's own FindMouseOver then descends into
        ''' nested children. Empty space returns Nothing.
        ''' </summary>
        Private Function FindMouseOver(ByVal x As Integer, ByVal y As Integer) As Control
            Dim i As Integer
            Dim c As Control
            Dim cmo As Control = Nothing

            For i = 0 To Me.m_Page.ControlCount - 1
                c = Me.m_Page.Control(i)
                If c.DrawingRectangle.Contains(x, y) Then
                    If c.Visible OrElse Me.InEditmode Then
                        cmo = c.FindMouseOver(x, y)
                        Exit For
                    End If
                End If
            Next i

            Return cmo
        End Function

        ''' <summary>
        ''' On a change, the old control gets MouseLeave and the new one MouseEnter, but only
        ''' outside edit mode. Both the shared field and the FormHost copy are updated so every
        ''' container sees the same hover target.
        ''' </summary>
        Private Sub SetMouseOver(ByVal d As Control)
            If m_MouseOverControl IsNot d Then
                If Not (m_MouseOverControl Is Nothing OrElse Me.m_Editmode) Then m_MouseOverControl.MouseLeave()

                m_MouseOverControl = d
                FormHost.m_MouseOverControl = d

                If Not (m_MouseOverControl Is Nothing OrElse Me.m_Editmode) Then m_MouseOverControl.MouseEnter()
            End If
        End Sub

        ''' <summary>
        ''' A drag or resize whose left button was released outside the box is finished here as if
        ''' MouseUp had arrived. Alt blocks all glue, and an empty glue list does too. Shift stops
        ''' horizontal glue while moving. The body then sizes, moves, or handles hover and the
        ''' rubber band.
        ''' </summary>
        Private Sub m_Box_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles m_Box.MouseMove
            Dim sizeMode As Boolean
            Dim newSizeDirection As SizingDirection

            If Me.m_Box IsNot Nothing Then
                If (Me.m_ControlMoving OrElse Me.m_ControlSizing) AndAlso _
                   ((System.Windows.Forms.Control.MouseButtons And System.Windows.Forms.MouseButtons.Left) <> System.Windows.Forms.MouseButtons.Left) Then
                    Me.m_Box_MouseUp(sender, e)
                    Exit Sub
                End If

                Try
                    Me.m_needRecalcAnchor = True
                    Dim blockGlue As Boolean = (System.Windows.Forms.Control.ModifierKeys And Keys.Alt) <> 0
                    Dim donotcheckparentmousebounds As Boolean = (System.Windows.Forms.Control.ModifierKeys And Keys.Shift) <> 0
                    If Me.m_htGlue.Count = 0 Then blockGlue = True

                    If Me.m_Editmode AndAlso Me.m_ControlSizing Then
                        Dim c As Control
                        Dim m2 As Rectangle
                        Dim nmp As Point
                        c = CType(FormHost.SelectedControl, Control)
                        m2 = Me.m_MovingRect
                        nmp = New Point(e.X, e.Y)

                        ' Snaps the dragged X to glue within each line's radius and records that
                        ' line's tag for the edge being dragged. A snapped right edge is pulled 2
                        ' px left unless it sits on the right border. For glue at 150 with radius
                        ' 5, a pointer at 147 becomes 148 when resizing the right edge.
                        If Not blockGlue Then
                            Me.m_MoversY1Snap(0) = 0
                            Me.m_MoversY2Snap(0) = 0
                            Me.m_MoversGlueHintsLeft(0) = ""
                            Me.m_MoversGlueHintsRight(0) = ""
                            Dim gi() As Control.GlueInfo
                            ReDim gi(Me.m_htGlue.Count - 1)
                            Me.m_htGlue.Values.CopyTo(gi, 0)
                            Array.Sort(gi)
                            Dim bd As Integer = 10000
                            Dim d2 As Integer = nmp.X
                            For Each glue As Control.GlueInfo In gi
                                Dim d3 As Integer = Math.Abs(d2 - glue.X)
                                If d3 <= glue.Radius AndAlso d3 < bd Then
                                    nmp.X = glue.X
                                    Select Case Me.m_SizeDirection
                                        Case SizingDirection.Left, SizingDirection.LeftTop, SizingDirection.LeftBottom
                                            Me.m_MoversGlueHintsLeft(0) = glue.Tag
                                        Case SizingDirection.Right, SizingDirection.RightTop, SizingDirection.RightBottom
                                            Me.m_MoversGlueHintsRight(0) = glue.Tag
                                            If nmp.X < Me.m_Box.ClientSize.Width - Me.RightBorder Then nmp.X -= 2
                                    End Select
                                End If
                            Next
                        End If

                        ' Keeps the pointer inside the inner area: not left of the left margin,
                        ' not above the rows band, not right of the right margin.
                        If nmp.X < Me.LeftBorder Then nmp.X = Me.LeftBorder
                        If nmp.Y < Me.UpperBorder + Me.PageRowsAreaHeight Then nmp.Y = Me.UpperBorder + Me.PageRowsAreaHeight
                        If nmp.X > Me.m_Box.ClientSize.Width - Me.RightBorder Then nmp.X = Me.m_Box.ClientSize.Width - Me.RightBorder

                        Dim m4 As Integer = 0

                        ' Only a top edge being dragged gets vertical snapping. The offset from
                        ' GetDYSnap moves the rectangle's top and the pointer Y together.
                        Select Case Me.m_SizeDirection
                            Case SizingDirection.LeftTop, SizingDirection.Top, SizingDirection.RightTop
                                If Not blockGlue Then m4 = Me.GetDYSnap(nmp)
                                If m4 <> 0 Then
                                    Me.m_MovingRect.Y += m4
                                    Me.m_MovingRect.Height -= m4
                                    nmp.Y += m4
                                End If
                        End Select

                        ' Moves only the dragged horizontal edge. For rect (40,30,100,20),
                        ' dragging Right to x=160 gives width 120, and dragging Left to x=20 gives
                        ' (20,30,120,20) with the right edge kept.
                        Select Case Me.m_SizeDirection
                            Case SizingDirection.Right, SizingDirection.RightTop, SizingDirection.RightBottom
                                Me.m_MovingRect = New Rectangle(Me.m_MovingRect.Left, Me.m_MovingRect.Top, nmp.X - Me.m_MovingRect.Left, Me.m_MovingRect.Height)
                            Case SizingDirection.LeftTop, SizingDirection.Left, SizingDirection.LeftBottom
                                Me.m_MovingRect = New Rectangle(nmp.X, Me.m_MovingRect.Top, Me.m_MovingRect.Right - nmp.X, Me.m_MovingRect.Height)
                        End Select

                        Select Case Me.m_SizeDirection
                            Case SizingDirection.LeftTop, SizingDirection.Top, SizingDirection.RightTop
                                Me.m_MovingRect = New Rectangle(Me.m_MovingRect.Left, nmp.Y, Me.m_MovingRect.Width, Me.m_MovingRect.Bottom - nmp.Y)
                            Case SizingDirection.LeftBottom, SizingDirection.Bottom, SizingDirection.RightBottom
                                Me.m_MovingRect = New Rectangle(Me.m_MovingRect.Left, Me.m_MovingRect.Top, Me.m_MovingRect.Width, nmp.Y - Me.m_MovingRect.Top)
                        End Select

                        Dim glueIndex As Integer = 0

                        ' Fills the glue tag of the edge not being dragged from the control's
                        ' hint, or a computed one when it has none. An uncompressed hint has the
                        ' form "left;X2;right". For "A;X2;B" the left part is "A" and the right
                        ' part is "B".
                        Dim hint As String
                        Dim vline As Integer
                        hint = c.LayoutHint
                        If hint = "" Then hint = c.CalculateLayoutHint(blockGlue)

                        hint = Forms.Control.LayoutHintUncompress(hint)

                        vline = hint.IndexOf("X2")
                        Select Case Me.m_SizeDirection
                            Case SizingDirection.LeftTop, SizingDirection.Left, SizingDirection.LeftBottom
                                If vline >= 0 AndAlso vline < hint.Length - 3 AndAlso hint.Chars(vline + 2) = ";"c Then
                                    Me.m_MoversGlueHintsRight(glueIndex) = hint.Substring(vline + 3)
                                End If
                            Case SizingDirection.RightTop, SizingDirection.Right, SizingDirection.RightBottom
                                If vline >= 0 Then
                                    If vline > 0 AndAlso hint.Chars(vline - 1) = ";"c Then vline -= 1
                                    Me.m_MoversGlueHintsLeft(glueIndex) = hint.Substring(0, vline)
                                Else
                                    Me.m_MoversGlueHintsLeft(glueIndex) = hint
                                End If
                        End Select

                        ' If either tag is still empty, a freshly calculated hint supplies the
                        ' missing side. Later, EndMoving writes a new hint only when both sides
                        ' are known.
                        If Me.m_MoversGlueHintsLeft(glueIndex) = "" OrElse Me.m_MoversGlueHintsRight(glueIndex) = "" Then
                            hint = c.CalculateLayoutHint(blockGlue)
                            hint = Forms.Control.LayoutHintUncompress(hint)
                            vline = hint.IndexOf("X2")
                            If Me.m_MoversGlueHintsRight(glueIndex) = "" AndAlso vline >= 0 AndAlso vline < hint.Length - 3 AndAlso hint.Chars(vline + 2) = ";"c Then
                                Me.m_MoversGlueHintsRight(glueIndex) = hint.Substring(vline + 3)
                            End If
                            If Me.m_MoversGlueHintsLeft(glueIndex) = "" Then
                                If vline >= 0 Then
                                    If vline > 0 AndAlso hint.Chars(vline - 1) = ";"c Then vline -= 1
                                    Me.m_MoversGlueHintsLeft(glueIndex) = hint.Substring(0, vline)
                                Else
                                    Me.m_MoversGlueHintsLeft(glueIndex) = hint
                                End If
                            End If
                        End If

                        ' When the size changes, the position is set with events suppressed so
                        ' only the size change raises them. The clamp handlers then see one
                        ' consistent update instead of two.
                        If c.Size <> Me.m_MovingRect.Size Then
                            c.InhibitRaiseEvents = True
                            c.Position = New Point(Me.m_MovingRect.Location.X, Me.m_MovingRect.Location.Y - Me.PageRowsAreaHeight)
                            c.InhibitRaiseEvents = False
                            c.Size = Me.m_MovingRect.Size
                        Else
                            c.Position = New Point(Me.m_MovingRect.Location.X, Me.m_MovingRect.Location.Y - Me.PageRowsAreaHeight)
                            c.Size = Me.m_MovingRect.Size
                        End If

                        Me.m_Movers(0).Location = Me.m_MovingRect.Location
                        Me.m_Movers(0).Size = c.Size

                        ' Paints the mover straight through its own Graphics for immediate
                        ' feedback, instead of waiting for the invalidated paint.
                        Dim g As Graphics
                        g = Me.m_Movers(0).CreateGraphics()
                        If g IsNot Nothing Then
                            Try
                                g.TranslateTransform(-c.Position.X, -c.Position.Y - Me.PageRowsAreaHeight)
                                c.Paint(g)
                            Finally
                                g.Dispose()
                            End Try
                        End If

                        Me.m_Box.Invalidate()
                    ElseIf Me.m_Editmode AndAlso Me.m_ControlMoving Then
                        Dim newControlPosition As Point
                        Dim i As Integer

                        ' The group's new top-left is the pointer minus the grab offset, kept
                        ' inside the inner area. For a client width of 300, a group 120 wide,
                        ' pointer x=250 and grab offset 30, the value 220 is pulled back to 180.
                        newControlPosition = New Point(e.X - Me.m_MovingOffset.X, e.Y - Me.m_MovingOffset.Y)

                        'Rechter Rand
                        If newControlPosition.X + Me.m_MovingRect.Width > Me.m_Box.ClientSize.Width - Me.RightBorder Then newControlPosition.X = Me.m_Box.ClientSize.Width - Me.RightBorder - Me.m_MovingRect.Width
                        If newControlPosition.X < Me.LeftBorder Then newControlPosition.X = Me.LeftBorder
                        If newControlPosition.Y < Me.UpperBorder + Me.PageRowsAreaHeight Then newControlPosition.Y = Me.UpperBorder + Me.PageRowsAreaHeight

                        Dim newMoverPosition As Point
                        Dim glueIndex As Integer
                        Dim moverPosition As Point
                        Dim moverSize As Size

                        newMoverPosition = newControlPosition
                        glueIndex = 0
                        ' The vertical snap offset is added to every mover, so the group snaps as
                        ' one. With glue blocked, the snap markers are cleared so none are drawn.
                        If Not blockGlue Then
                            glueIndex = Me.GetDYSnap(newMoverPosition)
                        Else
                            For i = 0 To Me.m_MoverCount - 1
                                Me.m_MoversY1Snap(i) = 0
                                Me.m_MoversY2Snap(i) = 0
                            Next i
                        End If
                        For i = 0 To Me.m_MoverCount - 1

                            Dim mc As Control

                            mc = CType(Me.m_MoverToControl(Me.m_Movers(i)), Control)
                            newControlPosition = New Point(newMoverPosition.X + Me.m_Offsets(i).X, newMoverPosition.Y + Me.m_Offsets(i).Y + glueIndex)


                            'Die ausgangseinstellung das dieses ding nicht als Mover geglued wird
                            Me.m_MoversGlueHintsLeft(i) = ""
                            Me.m_MoversGlueHintsRight(i) = ""

                            'smooth follow /nearest
                            If Not blockGlue AndAlso Not donotcheckparentmousebounds Then
                                Dim bd As Integer = 10000
                                For Each de As DictionaryEntry In Me.m_htGlue
                                    Dim glue As Control.GlueInfo
                                    Dim d2 As Integer
                                    glue = CType(de.Value, Control.GlueInfo)
                                    d2 = Math.Abs(newControlPosition.X - glue.X)
                                    If d2 <= glue.Radius AndAlso d2 < bd Then
                                        newControlPosition.X = glue.X
                                        Me.m_MoversGlueHintsLeft(i) = glue.Tag
                                    End If
                                Next de
                            End If
                            If newControlPosition.X + Me.m_MoversSizes(i).Width > Me.m_Box.ClientSize.Width - Me.RightBorder Then newControlPosition.X = Me.m_Box.ClientSize.Width - Me.RightBorder - Me.m_MoversSizes(i).Width
                            If newControlPosition.X < Me.LeftBorder Then newControlPosition.X = Me.LeftBorder

                            moverPosition = newControlPosition

                            ' Works out the right edge from the original width and snaps it with
                            ' the same 2 px inset, so moving near a line can stretch or shrink the
                            ' control. Left 100 and width 50 give a right edge of 150; glue at 153
                            ' with radius 5 makes it 151, so the width becomes 51.
                            newControlPosition = New Point(moverPosition.X + Me.m_MoversSizes(i).Width, moverPosition.Y + Me.m_MoversSizes(i).Height)

                            If Not blockGlue AndAlso Not donotcheckparentmousebounds Then
                                If newControlPosition.X > Me.m_Box.ClientSize.Width - Me.RightBorder Then newControlPosition.X = Me.m_Box.ClientSize.Width - Me.RightBorder
                                If newControlPosition.X < Me.LeftBorder Then newControlPosition.X = Me.LeftBorder

                                Dim bd As Integer = 10000
                                For Each de As DictionaryEntry In Me.m_htGlue
                                    Dim glue As Control.GlueInfo
                                    Dim t As Integer
                                    glue = CType(de.Value, Control.GlueInfo)
                                    t = Math.Abs(newControlPosition.X - glue.X)
                                    If t <= glue.Radius AndAlso t < bd Then
                                        newControlPosition.X = glue.X
                                        If newControlPosition.X < Me.m_Box.ClientSize.Width - Me.RightBorder Then newControlPosition.X -= 2
                                        Me.m_MoversGlueHintsRight(i) = glue.Tag
                                    End If
                                Next de
                            End If
                            moverSize = New Size(newControlPosition.X - moverPosition.X, Me.m_MoversSizes(i).Height)
                            ' Edges left untagged after snapping take their tag from the control's
                            ' calculated hint, so EndMoving can still write both sides.
                            If Me.m_MoversGlueHintsLeft(i) = "" OrElse Me.m_MoversGlueHintsRight(i) = "" Then
                                Dim hint As String
                                Dim vline As Integer
                                hint = mc.CalculateLayoutHint(blockGlue OrElse donotcheckparentmousebounds)
                                hint = Forms.Control.LayoutHintUncompress(hint)
                                vline = hint.IndexOf("X2")
                                If Me.m_MoversGlueHintsRight(i) = "" AndAlso vline >= 0 AndAlso vline < hint.Length - 3 AndAlso hint.Chars(vline + 2) = ";"c Then
                                    Me.m_MoversGlueHintsRight(i) = hint.Substring(vline + 3)
                                End If
                                If Me.m_MoversGlueHintsLeft(i) = "" Then
                                    If vline >= 0 Then
                                        If vline > 0 AndAlso hint.Chars(vline - 1) = ";"c Then vline -= 1
                                        Me.m_MoversGlueHintsLeft(i) = hint.Substring(0, vline)
                                    Else
                                        Me.m_MoversGlueHintsLeft(i) = hint
                                    End If
                                End If
                            End If

                            ' The control follows the mover at once (minus the rows band), so the
                            ' snap targets and hint calculations in the same drag see its new
                            ' place.
                            Me.m_Movers(i).Location = moverPosition
                            Me.m_Movers(i).Size = moverSize

                            mc.Position = New Point(moverPosition.X, moverPosition.Y - Me.PageRowsAreaHeight)
                            mc.Size = moverSize

                            Dim g As Graphics

                            g = Me.m_Movers(i).CreateGraphics()

                            If g IsNot Nothing Then
                                Try
                                    g.TranslateTransform(-mc.Position.X, -mc.Position.Y - Me.PageRowsAreaHeight)
                                    mc.Paint(g)
                                Finally
                                    g.Dispose()
                                End Try
                            End If
                        Next i

                        Me.m_Box.Invalidate()
                    Else
                        ' The armed rubber band becomes visible once the pointer has moved at
                        ' least the threshold (3 px) in both X and Y from the start. The end point
                        ' is then clamped to the box. If the shared mouse-down flag has been
                        ' cleared, the band is disarmed.
                        If Me.m_Editmode AndAlso Me.m_SelectFrameEnabled Then
                            If m_MouseDown Then
                                If Not Me.m_SelectFrameActive AndAlso Math.Abs(e.X - Me.m_SelectFrameStart.X) >= Me.m_SelectFrameThreshold AndAlso Math.Abs(e.Y - Me.m_SelectFrameStart.Y) >= Me.m_SelectFrameThreshold Then
                                    Me.m_SelectFrameActive = True
                                ElseIf Me.m_SelectFrameActive Then
                                    Me.m_SelectFrameEnd = New Point(e.X, e.Y)
                                    If Me.m_SelectFrameEnd.X > Me.m_Box.Width - 1 Then Me.m_SelectFrameEnd.X = Me.m_Box.Width - 1
                                    If Me.m_SelectFrameEnd.Y > Me.m_Box.Height - 1 Then Me.m_SelectFrameEnd.Y = Me.m_Box.Height - 1
                                    If Me.m_SelectFrameEnd.X < 0 Then Me.m_SelectFrameEnd.X = 0
                                    If Me.m_SelectFrameEnd.Y < 0 Then Me.m_SelectFrameEnd.Y = 0
                                    Me.m_Box.Refresh()
                                End If
                            Else
                                Me.m_SelectFrameEnabled = False
                            End If
                        End If

                        Dim mc As Control
                        Dim y2 As Integer

                        ' Outside edit mode the control under the pointer gets MouseMove in its
                        ' own coordinates. The control that took the press also keeps getting
                        ' moves while the pointer is elsewhere.
                        mc = Me.FindMouseOver(e.X, e.Y)
                        y2 = e.Y - Me.PageRowsAreaHeight

                        If Not Me.m_Editmode AndAlso Not mc Is Nothing Then
                            mc.MouseMove(e.X - mc.DrawingRectangle.X, y2 - mc.Position.Y)
                        End If
                        If Not m_MouseDownControl Is Nothing Then
                            If m_MouseDownControl IsNot mc Then
                                m_MouseDownControl.MouseMove(e.X - m_MouseDownControl.Position.X, y2 - m_MouseDownControl.Position.Y)
                            End If
                        End If
                        Me.SetMouseOver(mc)

                        ' Over the selected control in edit mode, the pointer is sorted into a
                        ' horizontal zone (1 left strip, 2 centre strip, 3 right strip) and a
                        ' vertical zone. For MoverSize 6 and a control at x=40 that is 100 wide,
                        ' the zones are x 41–45, 88–92 and 135–139. The pair of zones picks the
                        ' handle and the cursor, each axis only if the control is sizeable that
                        ' way.
                        If Not mc Is Nothing Then
                            If m_MouseOverControl Is FormHost.SelectedControl AndAlso Me.m_Editmode Then
                                'nach welcher seite hin liegt der ding, ohne markierung frage ob eine der seiten markiert ist, lschon geht es nicht
                                'L,R,T,B

                                Dim ms As Integer = Me.App.CurrentStyle.Metrics.MoverSize
                                Dim msh As Integer = CInt(ms / 2)
                                Dim lhv, lvv As Integer

                                If e.X > m_MouseOverControl.DrawingRectangle.X AndAlso e.X < m_MouseOverControl.DrawingRectangle.X + ms Then
                                    lhv = 1
                                End If
                                If e.X > m_MouseOverControl.DrawingRectangle.X + CInt(m_MouseOverControl.DrawingRectangle.Width / 2) - msh AndAlso _
                                   e.X < m_MouseOverControl.DrawingRectangle.X + CInt(m_MouseOverControl.DrawingRectangle.Width / 2) + msh Then
                                    lhv = 2
                                End If
                                If e.X < m_MouseOverControl.DrawingRectangle.X + m_MouseOverControl.DrawingRectangle.Width AndAlso _
                                   e.X > m_MouseOverControl.DrawingRectangle.X + m_MouseOverControl.DrawingRectangle.Width - ms Then
                                    lhv = 3
                                End If

                                If e.Y > m_MouseOverControl.DrawingRectangle.Y AndAlso _
                                   e.Y < m_MouseOverControl.DrawingRectangle.Y + ms Then
                                    lvv = 1
                                End If
                                If e.Y > m_MouseOverControl.DrawingRectangle.Y + CInt(m_MouseOverControl.DrawingRectangle.Height / 2) - msh AndAlso _
                                   e.Y < m_MouseOverControl.DrawingRectangle.Y + CInt(m_MouseOverControl.DrawingRectangle.Height / 2) + msh Then
                                    lvv = 2
                                End If
                                If e.Y < m_MouseOverControl.DrawingRectangle.Y + m_MouseOverControl.DrawingRectangle.Height AndAlso _
                                   e.Y > m_MouseOverControl.DrawingRectangle.Y + m_MouseOverControl.DrawingRectangle.Height - ms Then
                                    lvv = 3
                                End If

                                If lhv = 1 Then 'linke seite
                                    If m_MouseOverControl.SizeableHorizontal Then
                                        If lvv = 2 Then 'links
                                            newSizeDirection = SizingDirection.Left
                                            Me.Cursor = Cursors.SizeWE
                                            sizeMode = True
                                        End If
                                        If m_MouseOverControl.SizeableVertical Then 'obereck, untereck
                                            If lvv = 1 Then 'obereck
                                                newSizeDirection = SizingDirection.LeftTop
                                                Me.Cursor = Cursors.SizeNWSE
                                                sizeMode = True
                                            End If
                                            If lvv = 3 Then 'untereck
                                                newSizeDirection = SizingDirection.LeftBottom
                                                Me.Cursor = Cursors.SizeNESW
                                                sizeMode = True
                                            End If
                                        End If
                                    End If
                                ElseIf lhv = 2 Then 'obere, untere seite
                                    If m_MouseOverControl.SizeableVertical Then 'oben untenbereich
                                        If lvv = 1 Then 'oben
                                            newSizeDirection = SizingDirection.Top
                                            Me.Cursor = Cursors.SizeNS
                                            sizeMode = True
                                        ElseIf lvv = 3 Then 'unten
                                            newSizeDirection = SizingDirection.Bottom
                                            Me.Cursor = Cursors.SizeNS
                                            sizeMode = True
                                        End If
                                    End If
                                ElseIf lhv = 3 Then 'rechte seite
                                    If m_MouseOverControl.SizeableHorizontal Then
                                        If lvv = 2 Then 'rechts
                                            newSizeDirection = SizingDirection.Right
                                            Me.Cursor = Cursors.SizeWE
                                            sizeMode = True
                                        End If
                                        If m_MouseOverControl.SizeableVertical Then 'ecken oben unten
                                            If lvv = 1 Then 'oben
                                                newSizeDirection = SizingDirection.RightTop
                                                Me.Cursor = Cursors.SizeNESW
                                                sizeMode = True
                                            ElseIf lvv = 3 Then 'unten
                                                newSizeDirection = SizingDirection.RightBottom
                                                Me.Cursor = Cursors.SizeNWSE
                                                sizeMode = True
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        ' Without a handle under the pointer the cursor resets and the direction
                        ' becomes none, so the next press moves instead of sizing.
                        If Not sizeMode Then
                            Me.Cursor = Cursors.Default
                            Me.m_SizeDirection = SizingDirection.none
                        Else
                            Me.m_SizeDirection = newSizeDirection
                        End If
                    End If
                    Me.BoxOnMouseMove(e.X, e.Y)
                Catch ex As Exception
                Finally
                    Me.m_needRecalcAnchor = False
                End Try
                If Me.m_Box IsNot Nothing Then
                    Try
                        Me.m_Box.Update()
                    Catch : End Try

                End If
            End If
        End Sub

        ''' <summary>
        ''' Works only on the mover whose control is the shared hover target. It tries six top-edge
        ''' targets and keeps the closest. The targets are: the top border, another control's top
        ''' (both within 10 px), just below or above another control with a 2 px gap (within 4 px),
        ''' and just below (within 10 px) or above (within 4 px) with a 10 px gap. It sets the
        ''' marker Y values and returns the Y offset, or 0 when nothing is in range.
        ''' </summary>
        Private Function GetDYSnap(ByVal OFP As Point) As Integer
            Dim i As Integer
            Dim y1tmp, y2tmp As Integer

            y1tmp = 0
            y2tmp = 0
            If Not ControlContainer.m_MouseOverControl Is Nothing Then
                Dim omc As Control
                Dim omp As Point
                omc = ControlContainer.m_MouseOverControl
                omp = omc.Position
                For i = 0 To Me.m_MoverCount - 1
                    Me.m_MoversY1Snap(i) = 0
                    Me.m_MoversY2Snap(i) = 0
                    If CType(Me.m_MoverToControl(Me.m_Movers(i)), Control) Is ControlContainer.m_MouseOverControl Then
                        Dim p As Point
                        p = New Point(OFP.X + Me.m_Offsets(i).X, OFP.Y + Me.m_Offsets(i).Y)
                        Dim d As Integer
                        ' Starts with the top border as a candidate and a marker Y1 of minus the
                        ' border Y. Out of range, 100000 marks "no target", so any real target
                        ' within tolerance beats it.
                        Dim glueval As Integer = Me.UpperBorder + Me.PageRowsAreaHeight
                        d = Math.Abs(p.Y - (Me.UpperBorder + Me.PageRowsAreaHeight))
                        If d < 10 Then
                            y1tmp = -glueval
                        Else
                            glueval = 100000
                            d = 100000
                        End If
                        Dim fi As Integer

                        For fi = 0 To Me.ControlCount - 1
                            Dim wc As Control
                            Dim dy2 As Integer
                            wc = Me.Control(fi)
                            If Not Me.IsMoving(wc) Then
                                dy2 = Math.Abs(p.Y - (wc.Position.Y + Me.PageRowsAreaHeight))
                                If dy2 < d AndAlso dy2 < 10 Then
                                    d = dy2
                                    glueval = wc.Position.Y + Me.PageRowsAreaHeight
                                    y1tmp = -wc.Position.Y - Me.PageRowsAreaHeight
                                    y2tmp = glueval
                                End If
                            End If
                        Next fi

                        For fi = 0 To Me.ControlCount - 1
                            Dim wc As Control
                            wc = Me.Control(fi)
                            If Not Me.IsMoving(wc) Then
                                Dim dy2 As Integer
                                ' The "below another control" target sits 2 px under its bottom.
                                ' With a control at Y=20 and height 35 (no band), a top edge at 55
                                ' is 2 px from 57, so the function returns 2 with markers Y1=55
                                ' and Y2=57.
                                dy2 = Math.Abs(p.Y - (wc.Position.Y + Me.PageRowsAreaHeight + wc.Size.Height + 2))
                                If dy2 < d AndAlso dy2 < 4 Then
                                    d = dy2
                                    glueval = wc.Position.Y + Me.PageRowsAreaHeight + wc.Size.Height + 2 'eigentlichen unter das zu überlappende ohne +2 glue
                                    y1tmp = wc.Position.Y + Me.PageRowsAreaHeight + wc.Size.Height
                                    y2tmp = glueval
                                End If
                                Dim g As Integer
                                g = wc.Position.Y + Me.PageRowsAreaHeight - 2 - m_MouseOverControl.Size.Height

                                dy2 = Math.Abs(p.Y - (g))
                                If dy2 < d AndAlso dy2 < 4 Then
                                    d = dy2
                                    glueval = g
                                    y1tmp = wc.Position.Y + Me.PageRowsAreaHeight - 2
                                    y2tmp = wc.Position.Y + Me.PageRowsAreaHeight
                                End If
                            End If
                        Next fi

                        For fi = 0 To Me.ControlCount - 1
                            Dim wc As Control
                            wc = Me.Control(fi)
                            If Not Me.IsMoving(wc) Then
                                Dim dy2 As Integer
                                dy2 = Math.Abs(p.Y - (wc.Position.Y + Me.PageRowsAreaHeight + wc.Size.Height + 10))

                                If dy2 < d AndAlso dy2 < 10 Then
                                    d = dy2
                                    glueval = wc.Position.Y + Me.PageRowsAreaHeight + wc.Size.Height + 10 'eigentlichen unter das zu überlappende ohne +2 glue
                                    y1tmp = wc.Position.Y + Me.PageRowsAreaHeight + wc.Size.Height
                                    y2tmp = glueval
                                End If
                                Dim g As Integer
                                g = wc.Position.Y + Me.PageRowsAreaHeight - 10 - m_MouseOverControl.Size.Height
                                dy2 = Math.Abs(p.Y - (g))
                                If dy2 < d AndAlso dy2 < 4 Then
                                    d = dy2
                                    glueval = g
                                    y1tmp = wc.Position.Y + Me.PageRowsAreaHeight - 10
                                    y2tmp = wc.Position.Y + Me.PageRowsAreaHeight
                                End If
                            End If
                        Next fi

                        If glueval < 100000 Then
                            Me.m_MoversY1Snap(i) = y1tmp
                            Me.m_MoversY2Snap(i) = y2tmp
                            Return glueval - p.Y
                        End If
                    End If
                Next i
            End If
            Return 0
        End Function

        ''' <summary>
        ''' Linear search over the filled mover slots. It keeps the dragged controls themselves out
        ''' of the snap targets.
        ''' </summary>
        Private Function IsMoving(ByVal c As Control) As Boolean
            Dim i As Integer
            For i = 0 To Me.m_MoverCount - 1
                If CType(Me.m_MoverToControl(Me.m_Movers(i)), Control) Is c Then Return True
            Next i
            Return False
        End Function

        ''' <summary>
        ''' Clears the rubber band and the shared press flag, then ends whichever gesture was
        ''' running. A finished resize makes the new size the control's OriginalSize. Outside edit
        ''' mode the press control gets MouseUp in its coordinates and loses capture. The subclass
        ''' hook always runs last.
        ''' </summary>
        Private Sub m_Box_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles m_Box.MouseUp
            If Me.m_Box IsNot Nothing Then
                Try
                    Me.m_SelectFrameEnabled = False
                    m_MouseDown = False

                    If Me.m_Editmode AndAlso Me.m_ControlMoving Then
                        Me.EndMoving()
                        Me.m_ControlMoving = False
                        Me.Cursor = Cursors.Default
                    ElseIf Me.m_Editmode AndAlso Me.m_ControlSizing Then
                        Dim mz As Integer
                        Dim r As Rectangle
                        Dim i As Integer

                        Me.EndMoving()
                        Me.m_ControlSizing = False
                        Me.Cursor = Cursors.Default
                        ' A control just added from the toolbox gets an m_Z one above the highest
                        ' control it overlaps. Overlaps at 2 and 5 give 6, and no overlap gives 1,
                        ' because mz starts at 0.
                        If Me.m_AddingControl Then
                            r = CType(FormHost.SelectedControl, Control).Rect
                            For i = 0 To Me.m_Page.ControlCount - 1
                                If Me.m_Page.Control(i).Rect.IntersectsWith(r) AndAlso Me.m_Page.Control(i) IsNot FormHost.SelectedControl Then
                                    If Me.m_Page.Control(i).m_Z > mz Then mz = Me.m_Page.Control(i).m_Z
                                End If
                            Next i
                            CType(FormHost.SelectedControl, Control).m_Z = mz + 1
                            Me.m_AddingControl = False
                        End If

                        If TypeOf FormHost.SelectedControl Is Control Then
                            CType(FormHost.SelectedControl, Control).OriginalSize = CType(FormHost.SelectedControl, Control).Size
                        End If
                    ElseIf Me.m_Editmode AndAlso Me.m_SelectFrameActive Then
                        Dim indeed As Integer
                        Dim r As Rectangle
                        Dim hs As New Hashtable

                        Me.m_SelectFrameEnabled = False
                        Me.m_SelectFrameActive = False
                        'generate rectangle
                        r = Me.GetSelectionRectangle()

                        ' Every control whose rectangle touches the band is collected. None
                        ' selects the container, one selects that control, and several clear the
                        ' single selection and go into the multi-selection.
                        For indeed = 0 To Me.m_Page.ControlCount - 1
                            If Me.m_Page.Control(indeed).Rect.IntersectsWith(r) Then
                                hs.Add(Me.m_Page.Control(indeed), Me.m_Page.Control(indeed))
                            End If
                        Next indeed

                        If hs.Count = 0 Then 'no controls in range
                            If FormHost.SelectedControl IsNot Me Then
                                FormHost.SelectedControl = Me
                            End If
                        Else
                            If hs.Count = 1 Then
                                Dim ht As IDictionaryEnumerator
                                Dim hte As DictionaryEntry
                                ht = hs.GetEnumerator
                                While ht.MoveNext
                                    hte = CType(ht.Current, DictionaryEntry)
                                    FormHost.SelectedControl = hte.Value
                                    Exit While
                                End While
                            ElseIf hs.Count > 1 Then
                                Dim ht As IDictionaryEnumerator
                                Dim hte As DictionaryEntry
                                FormHost.SelectedControl = Nothing
                                ht = hs.GetEnumerator
                                While ht.MoveNext
                                    hte = CType(ht.Current, DictionaryEntry)
                                    FormHost.AddToMultiSelect(DirectCast(hte.Value, Control))
                                End While
                            End If
                        End If
                        Me.m_Box.Refresh()
                    ElseIf Not m_MouseDownControl Is Nothing Then
                        Me.m_Box.Capture = False
                        Dim oldc As Control = m_MouseDownControl
                        m_MouseDownControl = Nothing
                        oldc.MouseUp(e.X - oldc.DrawingRectangle.X, e.Y - oldc.Position.Y - Me.PageRowsAreaHeight)
                    End If
                    m_MouseDownControl = Nothing
                    Me.BoxOnMouseUp(e.X, e.Y)
                Catch
                End Try
                If Me.m_Box IsNot Nothing Then
                    Try
                        Me.m_Box.Update()
                    Catch : End Try
                End If
            End If
        End Sub

        ''' <summary>
        ''' Drops the rubber band and repaints so its outline disappears.
        ''' </summary>
        Friend Sub Unselect()
            Me.m_SelectFrameEnabled = False
            If Me.m_SelectFrameActive Then
                Me.m_SelectFrameActive = False

            End If
            Me.Refresh()
        End Sub

        ''' <summary>
        ''' Subclass hooks. MouseDown reaches its hook only on empty space; MouseMove and MouseUp
        ''' always reach theirs.
        ''' </summary>
        Protected Overridable Sub BoxOnMouseDown(ByVal x As Integer, ByVal y As Integer, ByVal Button As MouseButtons)
        End Sub

        Protected Overridable Sub BoxOnMouseMove(ByVal x As Integer, ByVal y As Integer)
        End Sub

        Protected Overridable Sub BoxOnMouseUp(ByVal x As Integer, ByVal y As Integer)
        End Sub

        Protected Overridable Sub BoxOnMouseLeave()
        End Sub

        ''' <summary>
        ''' The short overloads aim the tooltip at the container's box.
        ''' </summary>
        Public Sub ToolTipTextActivate(ByVal ToolText As String)
            ToolTipTextActivate(m_Box, ToolText)
        End Sub

        Public Sub ToolTipTextActivate(ByVal ItemID As Long, ByVal DefaultText As String, ByVal Bounds As Rectangle, Optional ByVal xml As String = Nothing)
            ToolTipTextActivate(m_Box, ItemID, DefaultText, Bounds, xml)
        End Sub

        Public Sub ToolTipTextActivate(ByVal params As Object, ByVal Bounds As Rectangle)
            ToolTipTextActivate(m_Box, params, Bounds)
        End Sub

        ''' <summary>
        ''' Walks up the host chain to the nearest extended form host and shows the item tooltip
        ''' only when that host's form is the active one, hiding the text tooltip first. Nothing
        ''' params hide it. Any failure during the lookup is swallowed and leaves the tooltips as
        ''' they were.
        ''' </summary>
        Public Sub ToolTipTextActivate(ByVal targetControl As System.Windows.Forms.Control, ByVal params As Object, ByVal Bounds As Rectangle)
            If params IsNot Nothing Then
                Try
                    Dim fh As FormHost = ControlDataProvider.Host
                    While fh IsNot Nothing AndAlso Not (TypeOf fh Is ExtendedFormHost)
                        fh = fh.Container.Host
                    End While
                    If DirectCast(fh, ExtendedFormHost).m_Form Is System.Windows.Forms.Form.ActiveForm Then
                        m_ToolTip.Hide()
                        m_BIToolTip.TriggerShow(targetControl, params, Bounds)
                    Else
                        If m_BIToolTip.Active Then m_BIToolTip.Hide()
                    End If
                Catch ex As Exception

                End Try
            Else
                If m_BIToolTip.Active Then m_BIToolTip.Hide()
            End If

        End Sub

        ''' <summary>
        ''' An ItemID of 0 hides the item tooltip. Otherwise it is shown only when the data
        ''' provider's form is the active form.
        ''' </summary>
        Public Sub ToolTipTextActivate(ByVal targetControl As System.Windows.Forms.Control, ByVal ItemID As Long, ByVal DefaultText As String, ByVal Bounds As Rectangle, Optional ByVal xml As String = Nothing)
            If ItemID <> 0 Then
                Try
                    If ControlDataProvider.Host.GetForm Is System.Windows.Forms.Form.ActiveForm Then
                        m_ToolTip.Hide()
                        m_BIToolTip.TriggerShow(targetControl, ItemID, DefaultText, Bounds, xml)
                    Else
                        If m_BIToolTip.Active Then m_BIToolTip.Hide()
                    End If
                Catch ex As Exception
                End Try
            Else
                If m_BIToolTip.Active Then m_BIToolTip.Hide()
            End If
        End Sub

        ''' <summary>
        ''' Uses the host's form, or the data provider host's form when there is no host. Each line
        ''' is cut to 200 characters (197 plus "...") and the whole text to 2000. A 250-character
        ''' line becomes 197 characters plus "...". Errors are traced instead of thrown.
        ''' </summary>
        Public Sub ToolTipTextActivate(ByVal targetControl As System.Windows.Forms.Control, ByVal ToolText As String)
            If ToolText <> "" Then
                Dim onactiveform As Boolean
                Try
                    onactiveform = If(Me.Host, Me.ControlDataProvider.Host)?.GetForm Is System.Windows.Forms.Form.ActiveForm

                    If onactiveform Then
                        Dim t() As String

                        t = Split(ToolText, vbCrLf)
                        Dim i As Integer
                        For i = 0 To t.GetUpperBound(0)
                            If t(i).Length > 200 Then
                                t(i) = Left(t(i), 197) & "..."
                            End If
                        Next
                        ToolText = Join(t, vbCrLf)
                        If ToolText.Length > 2000 Then ToolText = Left(ToolText, 1997) & "..."

                        Me.m_BIToolTip.Hide()
                        Me.m_ToolTip.TriggerShow(targetControl, ToolText)
                    Else
                        If Me.m_ToolTip.Active Then Me.m_ToolTip.Hide()
                    End If
                Catch ex As Exception
                    Portal.CurrentInstance.Trace.BW2Trace(ex, Me)
                End Try
            Else
                If Me.m_ToolTip.Active Then Me.m_ToolTip.Hide()
            End If
        End Sub

        ''' <summary>
        ''' The text tooltip is hidden at once, while the item tooltip only tries to hide. The
        ''' overload below can force it.
        ''' </summary>
        Public Sub ToolTipTextDeActivate()
            If Me.m_ToolTip IsNot Nothing AndAlso Me.m_ToolTip.Active Then
                Me.m_ToolTip.Hide()
            End If
            If Me.m_BIToolTip IsNot Nothing AndAlso Me.m_BIToolTip.Active Then
                Me.m_BIToolTip.TryHide()
            End If

        End Sub

        Public Sub ToolTipTextDeActivate(ByVal forceHide As Boolean)
            If Me.m_ToolTip IsNot Nothing AndAlso Me.m_ToolTip.Active Then
                Me.m_ToolTip.Hide()
            End If
            If Me.m_BIToolTip IsNot Nothing AndAlso Me.m_BIToolTip.Active Then
                If forceHide Then
                    Me.m_BIToolTip.Hide()
                Else
                    Me.m_BIToolTip.TryHide()
                End If
            End If

        End Sub

        ''' <summary>
        ''' Remembers where the popup opened so an "add control" choice from it places the control
        ''' at that spot.
        ''' </summary>
        Protected Overridable Sub ShowPopUpEditmode(ByVal l As MenuBar)
            Me.m_PopUpPosition = System.Windows.Forms.Cursor.Position
            l.ShowPopUp()
        End Sub

        ''' <summary>
        ''' The re-entry flag stops nested resizes caused by children or BoxOnResize. Children are
        ''' told first, then listeners. Glue is rebuilt because it depends on GetRectangle. The flag
        ''' is reset on both the normal and the failure path.
        ''' </summary>
        Friend Sub m_Box_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Box.Resize
            If Me.m_Box IsNot Nothing Then
                Try
                    If Me.m_InBoxResize Then Exit Sub
                    Me.m_InBoxResize = True

                    Dim i As Integer

                    For i = 0 To Me.m_Page.ControlCount - 1
                        Me.m_Page.Control(i).ContainerResize()
                    Next i

                    RaiseEvent Resize()
                    Try
                        Me.UpdateGlueLines()
                        Me.BoxOnResize()
                    Catch ex As Exception
                        If Me.ControlDataProvider IsNot Nothing Then
                            Me.ControlDataProvider.Portal.Trace.BW2Trace(ex, Me)
                        End If
                    End Try
                    Me.m_Box.Invalidate()
                    Me.m_InBoxResize = False
                Catch
                    Me.m_InBoxResize = False
                End Try
            End If
        End Sub

        Protected Overridable Sub BoxOnResize()
        End Sub

        ''' <summary>
        ''' Count and positional access go straight to the page, in page (paint) order.
        ''' </summary>
        Friend ReadOnly Property ControlCount() As Integer
            <System.Diagnostics.DebuggerStepThrough()> _
            Get
                Return Me.m_Page.ControlCount
            End Get
        End Property

        Default Friend ReadOnly Property Control(ByVal Index As Integer) As Control
            <System.Diagnostics.DebuggerStepThrough()> _
            Get
                Return Me.m_Page.Control(Index)
            End Get
        End Property

        ''' <summary>
        ''' Returns the first control whose name matches, or Nothing when there is no page or no
        ''' match.
        ''' </summary>
        Default Friend ReadOnly Property Control(ByVal Name As String) As Control
            <System.Diagnostics.DebuggerStepThrough()> _
            Get
                Dim i As Integer

                If Me.m_Page Is Nothing Then
                    Return Nothing
                Else
                    For i = 0 To Me.m_Page.ControlCount - 1
                        If Me.m_Page.Control(i).Name = Name Then Return Me.m_Page.Control(i)
                    Next i
                End If
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Rubber band state: the start is set on press, the end is tracked while dragging, Enabled
        ''' means armed and Active means shown.
        ''' </summary>
        Private m_SelectFrameStart As Point
        Private m_SelectFrameEnd As Point
        Protected m_SelectFrameEnabled As Boolean
        ''' <summary>
        ''' Minimum movement in pixels, on both axes, before an armed rubber band becomes visible.
        ''' </summary>
        Private m_SelectFrameThreshold As Integer = 3
        Private m_SelectFrameActive As Boolean
        Friend m_Tags(2) As String


        ''' <summary>
        ''' Records this box as the one under the pointer for all containers. MouseLeave clears it
        ''' again.
        ''' </summary>
        Private Sub m_Box_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Box.MouseEnter
            If Me.m_Box IsNot Nothing Then
                m_MouseOverContainer = Me
                If Me.m_Box IsNot Nothing Then
                    Try
                        Me.m_Box.Update()
                    Catch : End Try
                End If
            End If
        End Sub

        ''' <summary>
        ''' Same value as Editmode, but not overridable.
        ''' </summary>
        Public ReadOnly Property InEditmode() As Boolean
            <System.Diagnostics.DebuggerStepThrough()> _
            Get
                Return Me.m_Editmode
            End Get
        End Property

        Public Overridable Property Editmode() As Boolean
            <System.Diagnostics.DebuggerStepThrough()> _
            Get
                Return Me.m_Editmode
            End Get

            Set(ByVal Value As Boolean)
                ' Entering edit mode rebuilds glue, because snapping and glue drawing depend on
                ' it. A pattern-based container repaints on either change to show or hide its
                ' hatched frame.
                If Me.m_Editmode <> Value Then
                    Me.m_Editmode = Value
                    If Me.m_Editmode Then
                        Me.UpdateGlueLines()
                        If Me.m_Pattern IsNot Nothing Then Me.Refresh()
                        RaiseEvent EnterEditmode()
                    Else
                        If Me.m_Pattern IsNot Nothing Then Me.Refresh()
                        RaiseEvent LeaveEditmode()
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Without its own pattern the container reports the host's pattern GUID, so it then needs
        ''' a host.
        ''' </summary>
        Public Overridable ReadOnly Property PatternGUID() As String
            Get
                If Me.m_Pattern IsNot Nothing Then
                    Return Me.m_Pattern.GUID
                Else
                    Return Me.Host.PatternGUID
                End If
            End Get
        End Property
        Friend Overridable Sub CheckVisibility()
        End Sub
#Region " Load/Save Layout "
        Friend Sub GetLayoutStream(ByVal Writer As BinaryWriter)
            Me.OnGetLayoutStream(Writer)
        End Sub

        ''' <summary>
        ''' Format: Int32 version 4, then the platform and web flags, then a Boolean. True is
        ''' followed by a pattern reference: GUID, source property name, pattern name and the
        ''' replace pairs. False is followed by the page content. The reference is written only when
        ''' a pattern or source property exists and a pattern is not being saved.
        ''' </summary>
        Protected Overridable Sub OnGetLayoutStream(ByVal Writer As BinaryWriter)
            Writer.Write(4) 'Versionsnummer
            Writer.Write(Me.m_AvailablePlattform)
            Writer.Write(Me.m_AvailableWeb)
            If Me.m_Pattern IsNot Nothing OrElse Me.PatternSourcePropertyName <> "" Then
                If Not Me.m_PatternSaving Then
                    'Ich bin eine gespeicherte Pattern Maske!!
                    Writer.Write(True)

                    If Me.m_Pattern IsNot Nothing Then Writer.Write(Me.m_Pattern.GUID) Else Writer.Write("")
                    If Me.PatternSourcePropertyName IsNot Nothing Then Writer.Write(Me.PatternSourcePropertyName) Else Writer.Write("")
                    If Me.m_PatternSourcePatternName IsNot Nothing Then Writer.Write(Me.m_PatternSourcePatternName) Else Writer.Write("")
                    'dynamische Such/Replace strings wegschreiben
                    Writer.Write(Me.m_SQLReplace.Length)
                    Dim i As Integer
                    For i = 0 To Me.m_SQLReplace.GetUpperBound(0)
                        Writer.Write(Me.m_SQLReplace(i).FromVal)
                        Writer.Write(Me.m_SQLReplace(i).ToVal)
                    Next i
                    Exit Sub
                End If
            End If

            Writer.Write(False)
            Me.m_Page.GetLayoutStream(Writer, Me)
        End Sub

        Friend Sub SetLayoutStream(ByVal Reader As BinaryReader)
            Me.OnSetLayoutStream(Reader)
        End Sub

        ''' <summary>
        ''' The flags exist from version 4. Version 0 holds a count and, per control, a type name
        ''' followed by that control's own data. Later versions use the pattern flag: the names come
        ''' from version 2 and the replace pairs from version 3. A source property the business item
        ''' lacks is rejected by the setter, so loading falls back to the pattern GUID.
        ''' </summary>
        Protected Overridable Sub OnSetLayoutStream(ByVal Reader As BinaryReader)
            Dim i As Integer
            Dim Length As Integer
            Dim Typ As String
            Dim c As Control

            Dim version As Integer = Reader.ReadInt32
            If version >= 4 Then
                Me.m_AvailablePlattform = Reader.ReadBoolean
                Me.m_AvailableWeb = Reader.ReadBoolean
            End If

            If version = 0 Then
                Length = Reader.ReadInt32
                Me.m_Page.ControlCount = Length

                For i = 1 To Length
                    Typ = Reader.ReadString

                    c = Me.App.Controls.CreateInstance(Typ, Me)
                    If c IsNot Nothing Then
                        c.SetLayoutStream(Reader)
                        Me.Add(c)
                    End If
                Next i
            Else
                ' Patterns are stored with m_PatternSaving set, so their bytes hold page content.
                ' Loading one therefore takes the page branch and does not follow another pattern
                ' reference.
                If Reader.ReadBoolean Then
                    'Pattern....
                    Dim PatternGUID As String = Reader.ReadString()
                    If version > 1 Then
                        Me.PatternSourcePropertyName = Reader.ReadString()
                        Me.m_PatternSourcePatternName = Reader.ReadString()
                    End If
                    If version > 2 Then
                        'dynamische Such/Replace strings auslesen
                        Dim repCount As Integer = Reader.ReadInt32()
                        ReDim Me.m_SQLReplace(repCount - 1)
                        For i = 0 To repCount - 1
                            Me.m_SQLReplace(i).FromVal = Reader.ReadString()
                            Me.m_SQLReplace(i).ToVal = Reader.ReadString()
                        Next i
                    End If
                    If Me.PatternSourcePropertyName <> "" Then
                        Me.LoadDynamicPattern()
                    Else
                        Me.LoadPattern(PatternGUID)
                    End If
                Else
                    Me.m_Page.SetLayoutStream(Reader, Me)
                End If
            End If

            Dim i2 As Integer
            ' Runs after either branch. Controls created from a stream or a pattern are sized to
            ' the container and told that their page was entered.
            For i2 = 0 To Me.m_Page.ControlCount - 1
                Me.m_Page.Control(i2).ContainerResize()
                Me.m_Page.Control(i2).ContainerEnterPage()
            Next i2
        End Sub

        ''' <summary>
        ''' Exports nothing without a context. A pattern-based container exports only a pattern
        ''' element with its GUID, unless a pattern is being saved. Otherwise the page's protector,
        ''' if any, is exported (its errors ignored), then the page.
        ''' </summary>
        Public Overridable Sub ExportLayout(ByVal tw As XmlTextWriter, ByVal Context As BusinessObjects.ExportContext)
            If Context IsNot Nothing Then
                If Me.m_Pattern IsNot Nothing AndAlso Not Me.m_PatternSaving Then
                    'Export the patterninfo
                    tw.WriteStartElement("BW2Pattern")
                    tw.WriteAttributeString("PatternGuid", Me.m_Pattern.GUID)
                    tw.WriteEndElement()
                Else
                    Try
                        If Me.Page.Protector IsNot Nothing Then Me.Page.Protector.ExportLayout(tw, Context)
                    Catch
                    End Try
                    Me.Page.ExportLayout(tw, Context, False)
                End If
            End If
        End Sub
#End Region

        Friend Sub LoadDynamicPattern()
            Me.OnLoadDynamicPattern()
        End Sub

        ''' <summary>
        ''' Turns the source property's value into an item ID. GUID properties go through the
        ''' configuration lookup and ID properties convert directly. Other values convert directly
        ''' when numeric, else by GUID lookup, and failures give 0. Then the pattern named
        ''' m_PatternSourcePatternName is picked among that item's patterns. No ID, no patterns or
        ''' no matching name ends in NoDynamicPattern.
        ''' </summary>
        Protected Overridable Sub OnLoadDynamicPattern()
            If Me.m_PatternSourceProperty IsNot Nothing Then
                Dim iid As Long
                Dim items As Hashtable
                If Me.m_PatternSourceProperty.DataType = BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tGUID Then
                    iid = Me.ControlDataProvider.Portal.ConfigurationInfo.GetIDFromGUID(CStr(Me.m_PatternSourceProperty.Value))
                ElseIf Me.m_PatternSourceProperty.DataType = BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID Then
                    iid = CLng(Me.m_PatternSourceProperty.Value)
                Else
                    Try
                        If IsNumeric(Me.m_PatternSourceProperty.Value) Then
                            iid = CLng(Me.m_PatternSourceProperty.Value)
                        Else
                            iid = Me.ControlDataProvider.Portal.ConfigurationInfo.GetIDFromGUID(CStr(Me.m_PatternSourceProperty.Value))
                        End If
                    Catch : iid = 0
                    End Try
                End If

                If iid = 0 Then
                    Me.NoDynamicPattern()
                    Exit Sub
                End If

                items = Me.ControlDataProvider.Portal.PatternInfos.GetItemPatterns(iid)
                If items Is Nothing OrElse items.Count = 0 Then
                    Me.NoDynamicPattern()
                    Exit Sub
                End If
                Dim pat As PatternInfo
                ' pat is cleared at the end of every pass that does not match, so after the loop
                ' it holds a pattern only when one was found by name.
                For Each de As DictionaryEntry In items
                    pat = DirectCast(de.Value, Infos.PatternInfo)
                    If pat.Name = Me.m_PatternSourcePatternName Then Exit For
                    pat = Nothing
                Next
                If pat IsNot Nothing Then
                    Me.LoadPattern(pat.GUID)
                    Exit Sub
                End If
                Me.NoDynamicPattern()
            End If
        End Sub

        ''' <summary>
        ''' With no pattern for the current value, the container is emptied.
        ''' </summary>
        Protected Overridable Sub NoDynamicPattern()
            Me.Clear()
        End Sub

        Public Sub LoadPattern(ByVal GUID As String)
            Me.OnLoadPattern(GUID)
        End Sub

        ''' <summary>
        ''' Does nothing without a data provider. An unknown GUID empties the container. A pattern
        ''' of the wrong type throws before m_Pattern changes. The repaint is skipped while the host
        ''' is still setting its layout.
        ''' </summary>
        Protected Overridable Sub OnLoadPattern(ByVal GUID As String)
            Dim PInfo As PatternInfo
            Dim MS As MemoryStream
            Dim MSR As BinaryReader

            If Me.ControlDataProvider IsNot Nothing Then
                If Me.ControlDataProvider.Portal.PatternInfos.Exists(GUID) Then
                    PInfo = Me.ControlDataProvider.Portal.PatternInfos(GUID)
                    If PInfo.m_Type <> PatternInfo.PatternType.SingleContainer Then
                        Throw New Exception("pattern is not for a single container")
                    End If
                    Me.m_Pattern = PInfo
                    MS = New MemoryStream(Me.m_Pattern.LoadLayout())
                    MSR = New BinaryReader(MS)
                    Me.SetLayoutStream(MSR)
                    MSR.Close()
                    MS.Close()
                    If Me.m_Host Is Nothing OrElse Not Me.m_Host.SettingLayout Then
                        Me.Refresh()
                    End If
                Else
                    Me.Clear()
                    Me.Refresh()
                End If
            End If
        End Sub

        ''' <summary>
        ''' A pattern edited elsewhere is reloaded so every container using it shows the new layout.
        ''' </summary>
        Protected Overridable Sub m_Pattern_Changed() Handles m_Pattern.Changed
            Me.LoadPattern(Me.m_Pattern.GUID)
        End Sub

        ''' <summary>
        ''' Bring to front gives the selected control an m_Z one above the highest overlapping
        ''' control. Send to back gives it one below the lowest, and lz starts at 0, so overlaps at
        ''' 3 and -2 give -3 and no overlap gives -1. The page is then re-sorted so paint order
        ''' follows m_Z.
        ''' </summary>
        Private Sub m_MenuOrderOnClick(ByVal sender As Tools.MenuItem)
            Dim mz As Integer
            Dim i As Integer
            Dim r As Rectangle

            Select Case sender.Key
                Case "BringToFront"
                    If Not TypeOf FormHost.SelectedControl Is Page Then
                        If TypeOf FormHost.SelectedControl Is Control Then
                            r = CType(FormHost.SelectedControl, Control).Rect
                            For i = 0 To Me.m_Page.ControlCount - 1
                                If Me.m_Page.Control(i).Rect.IntersectsWith(r) AndAlso Me.m_Page.Control(i) IsNot FormHost.SelectedControl Then
                                    If Me.m_Page.Control(i).m_Z > mz Then mz = Me.m_Page.Control(i).m_Z
                                End If
                            Next i
                            CType(FormHost.SelectedControl, Control).m_Z = mz + 1
                            Me.m_Page.Sort()
                            Me.Refresh()
                        End If
                    End If
                Case "SendToBack"
                    If Not TypeOf FormHost.SelectedControl Is Page AndAlso TypeOf FormHost.SelectedControl Is Control Then
                        Dim lz As Integer

                        r = CType(FormHost.SelectedControl, Control).Rect
                        For i = 0 To Me.m_Page.ControlCount - 1
                            If Me.m_Page.Control(i).Rect.IntersectsWith(r) AndAlso Me.m_Page.Control(i) IsNot FormHost.SelectedControl Then
                                If Me.m_Page.Control(i).m_Z < lz Then lz = Me.m_Page.Control(i).m_Z
                            End If
                        Next i
                        CType(FormHost.SelectedControl, Control).m_Z = lz - 1
                        Me.m_Page.Sort()
                        Me.Refresh()
                    End If
            End Select
        End Sub

#Region " IBrowserPattern "

        Friend Sub DetachPattern()
            Me.OnDetachPattern()
        End Sub

        ''' <summary>
        ''' Keeps the loaded controls but forgets the pattern, so the next save writes them as the
        ''' container's own layout.
        ''' </summary>
        Protected Overridable Sub OnDetachPattern()
            Me.m_Pattern = Nothing
            Me.Refresh()
        End Sub

        ''' <summary>
        ''' Stores the current layout as a new pattern item with its bytes, type (hierarchical for
        ''' Container, single otherwise) and XML export. An item pattern is tied to the current
        ''' business item's ID. Otherwise it is tied to a business solution, read from the browse
        ''' info for one specific business object. If the dialog saves the item, the container is
        ''' bound to the new pattern.
        ''' </summary>
        Friend Sub SaveAsPattern(ByVal ItemPattern As Boolean)
            Dim pt As Infos.PatternInfo.PatternType

            If TypeOf Me Is Container Then
                pt = Infos.PatternInfo.PatternType.HierarchalContainer
            ElseIf TypeOf Me Is ControlContainer Then
                pt = Infos.PatternInfo.PatternType.SingleContainer
            End If

            Dim MS As MemoryStream
            Dim MSW As BinaryWriter
            Dim b() As Byte
            MS = New MemoryStream()
            MSW = New BinaryWriter(MS)
            Me.m_PatternSaving = True
            Me.GetLayoutStream(MSW)
            b = MS.ToArray
            MSW.Close()
            MS.Close()
            Me.m_PatternSaving = False
            Dim I As BusinessObjects.BusinessItem
            I = FormHost.m_EditItem.CreateItem("3231470f-6b50-41a5-827b-26280d49c25d", False)
            I.Properties("Layout").Value = b
            I.Properties("Type").Value = pt
            I.Properties("BusinessObjectInfo_LayoutXML").ManagedValue = Me.GetLayoutXML
            If ItemPattern Then
                I.Properties("BusinessSolutionGUID").OverrideReadOnly("")
                I.Properties("BusinessItem_ID").OverrideReadOnly(Me.BusinessItem.ID)
            Else
                If Me.BusinessItem.BusinessObject.GUID = "32524489-9748-40bd-a5f6-bf53585b8cc2" Then
                    I.Properties("BusinessSolutionGUID").OverrideReadOnly(CType(Me.BusinessItem, BusinessObjects.BrowseLayoutItem).BrowseInfo.BusinessSolutionGUID)
                Else
                    I.Properties("BusinessSolutionGUID").OverrideReadOnly(Me.BusinessItem.BusinessObject.BusinessSolutionGUID)
                End If
                I.Properties("BusinessItem_ID").OverrideReadOnly(0)
            End If

            I.ShowDialog()
            If Not I.m_ID = 0 Then

                ' An item pattern is found again later by name among the item's patterns, looked
                ' up through the property named here.
                If ItemPattern Then
                    Me.m_PatternSourcePropertyName = "Item_ID"
                    Me.m_PatternSourcePatternName = CStr(I.Properties("Name").Value)
                Else
                    Me.m_PatternSourcePropertyName = ""
                    Me.m_PatternSourcePatternName = ""
                End If
                If Me.Editmode Then FormHost.RefreshEditProperties()
                Me.m_Pattern = Me.ControlDataProvider.Portal.PatternInfos(I.GUID)
                Me.Refresh()
            End If


            I.Close()
        End Sub

        Friend Sub SavePattern()
            Me.OnSavePattern()
        End Sub

        ''' <summary>
        ''' Serializes the page content with m_PatternSaving set and writes it into the existing
        ''' pattern. The flag is reset in Finally even if saving fails.
        ''' </summary>
        Protected Overridable Sub OnSavePattern()
            Dim MS As MemoryStream
            Dim MSW As BinaryWriter
            MS = New MemoryStream()
            MSW = New BinaryWriter(MS)
            Me.m_PatternSaving = True
            Try
                Me.GetLayoutStream(MSW)

                Me.SavePattern(MS.ToArray)
            Finally
                MSW.Close()
                MS.Close()
                Me.m_PatternSaving = False
            End Try
        End Sub

        ''' <summary>
        ''' Opens the pattern item for writing by its ID, replaces its layout bytes and XML export,
        ''' then saves and closes it. Needs both a host and a current pattern.
        ''' </summary>
        Friend Sub SavePattern(ByVal b() As Byte)
            Dim BI As BusinessObjects.BusinessItem
            BI = Me.Host.BusinessItem.OpenItem(Me.m_Pattern.ID, BusinessObjects.BusinessItem.OpenStyle.OpenForWrite, Me.m_Pattern.Portal.ConfigurationInfo.BusinessObjectInfos("3231470f-6b50-41a5-827b-26280d49c25d"))
            BI.Properties("Layout").Value = b
            BI.Properties("BusinessObjectInfo_LayoutXML").ManagedValue = Me.GetLayoutXML
            BI.SaveAndClose()
        End Sub

        ''' <summary>
        ''' Produces an indented XML export under a single root element, with the declaration
        ''' written raw. m_PatternSaving is forced on so the page content is exported rather than a
        ''' pattern element, and the earlier value is restored afterwards.
        ''' </summary>
        Private Function GetLayoutXML() As String
            Dim ms As New StringWriter
            Dim tw As XmlTextWriter
            Dim psa As Boolean
            psa = m_PatternSaving
            tw = New XmlTextWriter(ms)
            Try
                tw.Indentation = 2
                tw.IndentChar = " "c
                tw.Formatting = Formatting.Indented

                tw.WriteRaw("<?xml version=""1.0"" encoding=""UTF-8"" ?>")
                tw.WriteStartElement("BW2Layout")
                Dim cxt As New BusinessObjects.ExportContext
                m_PatternSaving = True
                Me.ExportLayout(tw, cxt)
                tw.WriteEndElement()
                Return ms.ToString
            Finally
                m_PatternSaving = psa
                If tw IsNot Nothing Then tw.Close()
                If ms IsNot Nothing Then ms.Close()
            End Try
        End Function

#End Region
        ''' <summary>
        ''' Only a double click made with the left button reaches the hovered control.
        ''' </summary>
        Private Sub m_Box_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Box.DoubleClick
            Try
                If m_lastmousebutton = MouseButtons.Left Then
                    If Not m_MouseOverControl Is Nothing Then
                        m_MouseOverControl.DoubleClick()
                    End If
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Tells the hovered control the pointer left and clears the shared hover state. MouseLeave
        ''' errors do not stop the clearing.
        ''' </summary>
        Private Sub m_Box_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Box.MouseLeave
            Try
                If Not m_MouseOverControl Is Nothing Then
                    m_MouseOverControl.MouseLeave()
                End If
                FormHost.m_MouseOverControl = Nothing
            Catch ex As Exception
            End Try
            m_MouseOverControl = Nothing
            m_MouseOverContainer = Nothing
            If Me.m_Box IsNot Nothing Then
                Try
                    Me.m_Box.Update()
                Catch : End Try

            End If
        End Sub


        Private Sub m_Portal_DesignStyleChanged() Handles m_Portal.DesignStyleChanged
            Me.OnDesignStyleChanged()
        End Sub

        ''' <summary>
        ''' A new design style changes the surface color, so the box is recolored and everything
        ''' redrawn.
        ''' </summary>
        Public Overridable Sub OnDesignStyleChanged()
            Me.SetColors()
            Me.Redraw()
        End Sub

        Private Sub SetColors()
            If Me.m_Box IsNot Nothing Then
                Me.m_Box.BackColor = Application.CurrentInstance.CurrentStyle.Colors.GetColor("Surface")
            End If
        End Sub

        ''' <summary>
        ''' Errors while updating captions are traced so a translation change does not throw into
        ''' the portal.
        ''' </summary>
        Private Sub m_Portal_TranslationChanged(ByVal ID As Long, ByVal Key As String) Handles m_Portal.TranslationChanged
            Try
                Me.OnPortalTranslationChanged(ID, Key)
            Catch ex As Exception
                Me.m_Portal.Trace.BW2Trace(ex, Me)
            End Try
        End Sub

        ''' <summary>
        ''' The page caption is refreshed only when the changed key matches its caption key,
        ''' ignoring case.
        ''' </summary>
        Protected Overridable Sub OnPortalTranslationChanged(ByVal ID As Long, ByVal Key As String)
            If Me.m_Page IsNot Nothing AndAlso Me.m_Page.CaptionKey <> "" Then
                If String.Equals(Me.m_Page.CaptionKey, Key, StringComparison.InvariantCultureIgnoreCase) Then Me.m_Page.SetCaption()
            End If
        End Sub

        ''' <summary>
        ''' When the box is disposed from outside, the reference is dropped first and the MouseLeave
        ''' logic runs to clear the shared hover state.
        ''' </summary>
        Private Sub m_Box_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Box.Disposed
            If Me.m_Box IsNot Nothing Then
                Try
                    Me.m_Box = Nothing
                    Me.m_Box_MouseLeave(Me.m_Box, e)
                Catch
                End Try
            End If
        End Sub


#Region " Drag And Drop "
        ''' <summary>
        ''' Source control of a drag started here. GiveFeedback shows the default drag cursors only
        ''' while it is set.
        ''' </summary>
        Private m_DragDropStarted As Control = Nothing
        ''' <summary>
        ''' Puts the source control's hash code into the data so a drop target can recognize where
        ''' the drag came from. DoDragDrop returns only when the drag ends.
        ''' </summary>
        Public Sub StartDragDrop(ByVal c As Control, ByVal data As System.Windows.Forms.IDataObject)

            m_DragDropStarted = c
            m_lastpos = InvalidPoint
            data.SetData("SourceTreeGridHashCode", c.GetHashCode)
            m_Box.DoDragDrop(data, DragDropEffects.Copy)
        End Sub

        Private Sub m_Box_GiveFeedback(ByVal sender As Object, ByVal e As System.Windows.Forms.GiveFeedbackEventArgs) Handles m_Box.GiveFeedback
            If Not m_DragDropStarted Is Nothing Then
                e.UseDefaultCursors = True
            Else
                e.UseDefaultCursors = False
            End If
        End Sub
        ''' <summary>
        ''' Escape cancels. Any action other than continuing ends the tracking of the drag source.
        ''' </summary>
        Private Sub m_Box_QueryContinueDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.QueryContinueDragEventArgs) Handles m_Box.QueryContinueDrag
            If e.EscapePressed Then
                e.Action = DragAction.Cancel
            End If
            If Not e.Action = DragAction.Continue Then
                m_DragDropStarted = Nothing

            End If
        End Sub

        ''' <summary>
        ''' The drop goes only to the control whose last QueryDragOver accepted it. The drag state
        ''' is then reset.
        ''' </summary>
        Private Sub m_Box_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles m_Box.DragDrop
            If Not m_DragOver Is Nothing Then
                If m_DragEffect <> DragDropEffects.None Then
                    m_DragOver.DragDrop(e)
                    m_DragEffect = Windows.Forms.DragDropEffects.None
                    m_DragOver = Nothing
                    m_DragDropStarted = Nothing
                End If
            End If
            m_lastpos = InvalidPoint
        End Sub

        ''' <summary>
        ''' Drag coordinates arrive in screen space and are converted before hit-testing.
        ''' </summary>
        Private Sub m_Box_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles m_Box.DragEnter
            Dim p As Point

            p = New Point(e.X, e.Y)
            p = m_Box.PointToClient(p)
            m_DragOver = FindMouseOver(p.X, p.Y)
        End Sub
        Private Sub m_Box_DragLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Box.DragLeave
            On Error Resume Next
            If Not m_DragOver Is Nothing Then
                m_DragOver.DragLeave()
                m_DragOver = Nothing
            End If
            m_lastpos = InvalidPoint
        End Sub

        Private m_DragOver As Control = Nothing
        Private m_lastpos As Point = InvalidPoint
        Private m_DragEffect As DragDropEffects = Windows.Forms.DragDropEffects.None
        ''' <summary>
        ''' Re-evaluates only when the client position changed. When the target changes, the old one
        ''' gets DragLeave. The new target decides the effect, which is stored so DragDrop can check
        ''' it.
        ''' </summary>
        Private Sub m_Box_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles m_Box.DragOver
            Try
                Dim p As Point
                p = New Point(e.X, e.Y)
                p = m_Box.PointToClient(p)
                If m_lastpos <> p Then
                    m_lastpos = p
                    Dim dobeforemcd As Control = m_DragOver
                    m_DragOver = FindMouseOver(p.X, p.Y)
                    If Not m_DragOver Is Nothing Then
                        If dobeforemcd IsNot m_DragOver AndAlso Not dobeforemcd Is Nothing Then
                            dobeforemcd.DragLeave()
                        End If
                        m_DragEffect = m_DragOver.QueryDragOver(e)
                        Console.WriteLine(m_DragOver.GetType.ToString & ":" & m_DragOver.GUID & "::" & CInt(m_DragEffect))
                        e.Effect = m_DragEffect
                    ElseIf Not dobeforemcd Is Nothing Then
                        dobeforemcd.DragLeave()
                        m_DragEffect = Windows.Forms.DragDropEffects.None
                    Else
                        m_DragEffect = Windows.Forms.DragDropEffects.None
                    End If
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Needs a live box.
        ''' </summary>
        Public Function PointToClient(ByVal p As Point) As Point
            Return Me.m_Box.PointToClient(p)
        End Function
#End Region

        ''' <summary>
        ''' Bit flags: Left 1, Right 2, Top 4, Bottom 8. The corners are sums, for example LeftTop =
        ''' 1+4 = 5 and RightBottom = 2+8 = 10, which is why MouseDown can add Bottom to Right.
        ''' </summary>
        Private Enum SizingDirection As Integer
            none = 0
            Left = 1
            Right = 2
            Top = 4
            Bottom = 8
            LeftTop = 5
            LeftBottom = 9
            RightTop = 6
            RightBottom = 10
        End Enum

    End Class
End Namespace
