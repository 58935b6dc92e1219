' Holds the per-instance and shared state of a form control, and handles its creation,
' initialization and teardown. The constructor binds the control to its container, takes the
' portal from the container's data provider, registers a generated name with the host when there
' is one, creates a Protector and assigns a fresh GUID. Init runs afterwards: it picks a tab index
' from the sibling controls, then calls the OnInit hook and raises an "OnInit" control event.
' Dispose tears the control down in a fixed order, ending by clearing references and setting the
' init state to Disposed.
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms.Containers
Imports OblaTec.BW2Browser.VCS
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.System
Imports OblaTec.BW2Browser.Skin
Imports OblaTec.BW2Browser.Controls.Forms
Imports OblaTec.BW2Browser.Controls.Design
Imports OblaTec.BW2Browser.Controls.Display
Imports OblaTec.BW2Browser.Forms.Dialogs
Imports OblaTec.BW2Browser.Controls.Design.NotifierDialog
Imports OblaTec.BW2Browser.UserSettings

Imports System.Drawing
Imports System.Collections.Generic

Namespace Forms
Partial Public Class Control
    Implements IEditable
    Implements IComparable
    Implements IDisposable
    Implements IntelliSensePropertyProvider


    Protected Shared ReadOnly traceSwitchFocus As New TraceSwitch("BW2ControlFocus", "BW2ControlBW2ControlFocus")
    Protected Shared ReadOnly traceControl As New TraceSource("Client.Controls")

    Private m_MouseDownClicked As Boolean

    'Interface properties/events
    Protected ispc As IntelliSensePropertyCollector

    Friend m_Initializing As Boolean = False
    Friend m_InitializingVisible As Boolean = False

    Private m_IgnoreRefresh As Boolean = False

    Private WithEvents m_Container As ControlContainer
    Private m_DrawClipRect As Rectangle
    Private m_Draw As Drawing
    Private m_SelectedItemID As Long = 0

    Private m_InhibitRefreshPaint As Boolean
    Private m_InhibitRaiseEvents As Boolean
    Private m_EditItemGUID As String
    Private m_PageNo As Integer = -1
    Private m_OnceVisible As Boolean
    Private m_LastHidden As Boolean = True
    Private m_RefreshNeed As Boolean
    Private m_Disposed As Boolean
    Private m_InvalidData As Boolean = False
    Private m_RefreshNeeded As Boolean = True
    Friend m_Z As Integer = 0
    Private m_LastMouseDown As Point
    Friend m_Cursor As Cursor = Cursors.Default
    Private m_Leaving As Boolean
    Private m_Entering As Boolean
    Private m_CurrentContextHelp As String
    Private m_Busy As Boolean = False
    Private m_Protection As RoleProtector.ProtectionLevel = RoleProtector.ProtectionLevel.ReadWrite
    Private m_HandleTab As Boolean = True
    Private m_HotKey As HotKey = New HotKey
    Private m_GUID As String = ""
    Private m_GUIDEnabled As Boolean = True
    Friend m_Name As String = ""
    Private m_Visible As Boolean = True
    Private m_DefaultEnabled As Boolean = True
    Private m_DefaultVisible As Boolean = True
    Private m_Enabled As Boolean = True
    Private m_AvailablePlattform As Boolean = True
    Private m_AvailableWeb As Boolean = True
    Private m_DoNotSave As Boolean = False
    Private m_TabStop As Boolean = True
    Private m_TabIndex As Integer = 0
    ''' <summary>
    ''' VB declares the upper bound, so this array has three slots, indices 0 to 2.
    ''' </summary>
    Private m_Tags(2) As String
    Private m_Position As Point
    Private m_Size As Size = New Size(10, 10)
    Private m_OriginalSize As Size = New Size(10, 10)
    Private m_DefaultSize As Size = New Size(200, 200)
    Private Shared DefaultDL As Integer = 30
    Private m_Anchor As Anchor
    Private m_SizeableHorizontal As Boolean = True
    Private m_SizeableVertical As Boolean = True
    Friend m_Protector As Protector
    Private m_CustomLayoutVersion As Integer
    Private m_LayoutVersion As Integer
    Friend Shared m_SmallControlDistance As Integer = 2
    Friend Shared m_LargeControlDistance As Integer = 10

    Private m_Parent As Control
    ''' <summary>
    ''' Starts as an empty array, and m_ChildCount tracks how many slots are used. Loops therefore
    ''' run to m_ChildCount - 1 rather than to the array length.
    ''' </summary>
    Private m_Children() As Control = New Control() {}
    Private m_ChildCount As Integer
    Friend m_MouseOverChild As Control
    Private m_MouseDownChild As Control
    Private m_ContainsSQL As Boolean

    Private m_LayoutHint As String = ""

    Private m_Skin As ISkin = OblaTec.BW2Browser.Skin.BW2Skin.Instance

    Private m_modified As Boolean = False

    Private m_hiddenWithRearrange As Boolean = False
    Protected m_KillingFocus As Boolean = False

    Private m_hasFocus As Boolean = False

    Private WithEvents m_MyMenuItem As MenuItem

    Private WithEvents m_Portal As Portal

    Friend Shared WithEvents m_BalloonForm As BalloonForm
    Friend Shared WithEvents m_BalloonBox As BalloonForm

    ''' <summary>
    ''' Shared, so one timer, control list and busy flag serve every Control instance in the
    ''' process.
    ''' </summary>
    Private Shared WithEvents ms_DataValidationTimer As Timer = New Timer
    Private Shared ms_DataValidationControlList As List(Of Control) = New List(Of Control)
    Private Shared ms_busy_DataValidationTimer As Boolean = False

    Private Shared WithEvents ms_DisplayValidationTimer As Timer = New Timer
    Private Shared ms_DisplayValidationControlList As List(Of Control) = New List(Of Control)
    Private Shared ms_busy_DisplayValidationTimer As Boolean = False

    Private m_invalidRects As List(Of Rectangle)

    Private m_RefreshingDisplay As Boolean = False
    Private m_RefreshingData As Boolean = False

    ''' <summary>
    ''' Starts as Created, and Dispose later moves it to Disposing and then to Disposed.
    ''' </summary>
    Friend m_ControlInitState As ControlInitState = OblaTec.BW2Browser.Forms.ControlInitState.Created

    Private m_StickyFocus As Boolean = False

    Private m_RequiredUserSettingsVersion As Integer = 0

    ' public events to get informed of changes to the control
    Public Event [Resize] As ResizeEventHandler
    Public Event [Move] As MoveEventHandler

    Public Event [Hide] As HideEventHandler
    Public Event [Show] As ShowEventHandler
    Public Event [PropertyChanged] As PropertyChangedEventHandler

    Public Event [GotFocus] As GotFocusEventHandler
    Public Event [LostFocus] As LostFocusEventHandler

    Public Event [Activate] As ActivateEventHandler
    Public Event [DeActivate] As DeActivateEventHandler
    Public Event [IgnoreDeActivate] As IgnoreDeActivateEventHandler

    Public Event [SelectedItemIDChanged] As SelectedItemIDChangedEventHandler
    Public Event [SelectionChanged] As SelectionChangedEventHandler

    Public Event [OnRefreshControl] As OnRefreshControlEventHandler

    Public ReadOnly Property Skin As ISkin
        Get
            Return m_Skin
        End Get
    End Property


#Region "CREATION AND DISPOSE"
    ' provide the basic properties to initialize the control
    Public Sub New(ByVal Container As ControlContainer)
        m_Container = Container
        ' The null-conditional operator leaves m_Portal as Nothing when the container has no data
        ' provider. Container itself must not be Nothing, because it is dereferenced here.
        m_Portal = Container.ControlDataProvider?.Portal

        ' Reads through the Container property, so m_Container must already be assigned.
        SetDrawBackColor(Me.Container.Backcolor)
        ' Without a host, no name is generated and m_Name stays empty.
        If Not Container.Host Is Nothing Then
            m_Name = Container.Host.GetNewName(Me.GetType)
            Container.Host.RegisterName(m_Name, Me)
        End If
        m_Protector = New Protector(Container, Me)
        SetNewGUID()
    End Sub


    Friend Sub SetNewGUID()
        ' Guid.ToString gives the hyphenated 36-character form.
        m_GUID = System.Guid.NewGuid.ToString
    End Sub

    Friend Sub Init()
        Dim i As Integer
        Dim ctl As Control
        Dim TabIndex As Integer

        ' The tab index is only derived in edit mode or for a nested control. Otherwise m_TabIndex
        ' keeps its default of 0.
        If Container.InEditmode OrElse Not m_Parent Is Nothing Then
            Dim NoOfChildren As Integer
            If m_Parent Is Nothing Then
                ' Top-level controls count their page's controls, and nested ones count the
                ' parent's used child slots. With no controls the loop runs from 0 to -1 and does
                ' nothing.
                NoOfChildren = Container.Page.ControlCount - 1
            Else
                NoOfChildren = m_Parent.m_ChildCount - 1
            End If
            For i = 0 To NoOfChildren
                If m_Parent Is Nothing Then
                    ctl = Container.Page(i)
                Else
                    ctl = m_Parent.m_Children(i)
                End If
                ' Finds the highest positive tab index among the siblings. For example, siblings
                ' with 0, 3 and 7 give TabIndex = 7, so m_TabIndex becomes 8. If every sibling has
                ' 0, m_TabIndex is left unchanged.
                If ctl.TabIndex > 0 AndAlso ctl.TabIndex > TabIndex Then TabIndex = ctl.TabIndex
            Next

            If TabIndex > 0 Then m_TabIndex = TabIndex + 1
        End If

        ' Exceptions from the OnInit override or from event handlers are traced as warnings and
        ' swallowed, so a failing initializer does not abort creation.
        Try
            OnInit()
            Dim ea As New ControlEventArg("OnInit", Nothing)
            Container.RaiseControlEvent(Me, ea)
        Catch ex As Exception
            TraceWarning(ex)
        End Try
    End Sub

    ' let derived classes initialize after basic properties have been set
    Protected Overridable Sub OnInit()
    End Sub

    ' implement the IDisposeable interface
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Any step that raises an error is skipped and teardown carries on. For example, if m_Draw
        ' is Nothing, the call to m_Draw.Dispose fails and the remaining cleanup still runs.
        On Error Resume Next

        ' A repeated Dispose call returns at once.
        If m_Disposed Then
            Exit Sub
        End If

        m_ControlInitState = ControlInitState.Disposing


        HideBalloons(Me)

        ' Set before the children are disposed. A child whose m_Parent is this control then sees
        ' m_Disposed as True and skips RemoveChildControl, so m_Children is not altered while this
        ' loop walks it.
        m_Disposed = True
        LeaveFocus()

        For i As Integer = 0 To m_ChildCount - 1
            m_Children(i).Dispose()
            ' Clears each slot so the array no longer references the disposed children.
            m_Children(i) = Nothing
        Next

        m_ChildCount = 0

        ' Detaches only from a parent that is still alive. A parent that is itself disposing
        ' clears its own slots instead.
        If Not m_Parent Is Nothing AndAlso Not m_Parent.m_Disposed Then
            m_Parent.RemoveChildControl(Me)
        End If

        ' Deregisters only a name the host actually knows. This covers controls created without a
        ' host, whose name is empty.
        If Not Container.Host Is Nothing AndAlso Container.Host.NameExists(Name) Then Container.Host.DeRegisterName(Name)


        'Detach tool item
        Dim ctlMenus As Menus = GetMenus()
        ' The control's menu entry is keyed by its Name, so it is removed only when such a key
        ' exists.
        If Not ctlMenus Is Nothing AndAlso ctlMenus.KeyExists(Name) Then
            ctlMenus.Item(Name).Remove()
        End If

        ProcessVisibility()

        ' Settings are saved and OnDispose runs before the references below are cleared, so
        ' derived code can still reach the container, drawing object and protector.
        OnSaveUserSettings()

        OnDispose()

        m_Draw.Dispose()
        m_Draw = Nothing
        ' From here on, any member that goes through Container fails, which On Error Resume Next
        ' then skips.
        m_Container = Nothing

        m_HotKey = Nothing
        m_MouseDownChild = Nothing
        m_MouseOverChild = Nothing
        m_MyMenuItem = Nothing

        m_Parent = Nothing
        m_Portal = Nothing
        m_Protector = Nothing
        m_Tags = Nothing

        m_ControlInitState = ControlInitState.Disposed
    End Sub

    ' let derived classes dispose after basic disposing is done
    Protected Overridable Sub OnDispose()
    End Sub

    ' used to tell someone that the control has been disposed
    Public ReadOnly Property Disposed() As Boolean
        Get
            ' Becomes True at the start of teardown, not at its end, so it already reports True
            ' while Dispose is still running.
            Return m_Disposed
        End Get
    End Property
#End Region
End Class
End Namespace
