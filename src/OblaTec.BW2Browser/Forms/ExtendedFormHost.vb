' Two plain layout classes sit next to the form host. ObjectTab splits its Rect into bands stacked
' from the top: a full-width top group, a row of up to three equal-width middle columns, and a
' full-width bottom group. It then outlines each band, and the gaps between neighbouring middle
' columns, on a Graphics. ExtendedFormHost binds a FormHost to a BW2Form window: it sizes the
' window from the layout, keeps the window bounds in user settings, shows the window modeless or
' modal, and switches edit mode. OnLoadSettings fills the m_User* fields that OnSetLayout,
' ShowForm and OnSaveSettings read later. ShowForm raises m_firsttime, and the first Activated
' event consumes it to set the initial focus.
Imports System.IO
Imports System.Drawing
Imports System.Windows.Forms
Imports OblaTec.BW2Browser.Application
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls.Design
Imports OblaTec.BW2Browser.Forms

Namespace Forms
Public Class ObjectTab

    Friend Sub New()
    End Sub

    Private m_Captions(99) As String


    ''' <summary>
    ''' Each band gets a fixed pixel height at construction; ArrangeContainers uses these heights
    ''' and only works out widths and positions.
    ''' </summary>
    Private m_ContainersTop As New DashContainers(50)
    Private m_ContainersMiddleLeft As New DashContainers(200)
    Private m_ContainersMiddleCenter As New DashContainers(180)
    Private m_ContainersMiddleRight As New DashContainers(220)
    Private m_ContainersBottom As New DashContainers(70)

    ''' <summary>
    ''' These are the gaps between adjacent middle columns, set by ArrangeSizers; the Visible flags
    ''' tell Paint whether each one is drawn.
    ''' </summary>
    Private m_SizerLeft As System.Drawing.Rectangle
    Private m_SizerRight As System.Drawing.Rectangle
    Private m_SizerLeftVisible As Boolean
    Private m_SizerRightVisible As Boolean

    Private m_Rect As Rectangle
    Friend Property Rect() As Rectangle
        Get
            Return m_Rect
        End Get
        Set(ByVal value As Rectangle)
            m_Rect = value
        End Set
    End Property


    ''' <summary>
    ''' Margins inside Rect and spacing between bands, in pixels; the defaults put 5 pixels above
    ''' the first band, below the last, and between bands and columns.
    ''' </summary>
    Private m_ContainersLeftBorder As Integer = 0
    Private m_ContainersUpperBorder As Integer = 5
    Private m_ContainersRightBorder As Integer = 0
    Private m_ContainersLowerBorder As Integer = 5

    Private m_ContainersDistanceHorizontal As Integer = 5
    Private m_ContainersDistanceVertical As Integer = 5

    ''' <summary>
    ''' Containers must be placed first, because ArrangeSizers builds its rectangles from the
    ''' container Rects just assigned.
    ''' </summary>
    Friend Sub Arrange()
        ArrangeContainers()
        ArrangeSizers()
    End Sub

    Private Sub ArrangeContainers()
        Dim r As New Rectangle

        ' The local called xBase holds the usable width, not an x position; top, bottom and the
        ' middle row share it.
        Dim xBase As Integer = m_Rect.Width - m_ContainersLeftBorder - m_ContainersRightBorder
        Dim yBase As Integer = m_ContainersUpperBorder

        ' Top
        If m_ContainersTop.Count > 0 Then
            ' Rectangles are built relative to Rect and then shifted by Rect.Location, so the
            ' stored Rects are in the same coordinates as Rect itself.
            r = New Rectangle(m_ContainersLeftBorder, yBase, xBase, m_ContainersTop.Height)
            r.Offset(m_Rect.Location)
            m_ContainersTop.Rect = r
            yBase += m_ContainersTop.Height + m_ContainersDistanceVertical
        End If

        ' Three middles
        Dim w As Integer
        ' w counts the middle groups that are present; the row width is divided evenly among only
        ' those groups.
        If m_ContainersMiddleLeft.Count > 0 Then
            w += 1
        End If
        If m_ContainersMiddleCenter.Count > 0 Then
            w += 1
        End If
        If m_ContainersMiddleRight.Count > 0 Then
            w += 1
        End If

        If w > 0 Then
            ' With width 800 and three groups, wOne = CInt((800 - 2*5) / 3) = 263, giving x
            ' positions 0, 268 and 536; CInt rounds halves to even, so for two groups (800 - 5) /
            ' 2 = 397.5 becomes 398.
            Dim wOne As Integer = CInt((xBase - ((w - 1) * m_ContainersDistanceHorizontal)) / w)

            Dim xNext As Integer = m_ContainersLeftBorder
            ' yStd ends up as the tallest present middle group, so the next band begins below the
            ' tallest column; with the defaults the row is 220 high and the bottom band starts at
            ' 60 + 220 + 5 = 285.
            Dim yStd As Integer
            If m_ContainersMiddleLeft.Count > 0 Then
                r = New Rectangle(xNext, yBase, wOne, m_ContainersMiddleLeft.Height)
                r.Offset(m_Rect.Location)
                m_ContainersMiddleLeft.Rect = r
                xNext += wOne + m_ContainersDistanceHorizontal
                yStd = Math.Max(yStd, m_ContainersMiddleLeft.Height)
            End If
            If m_ContainersMiddleCenter.Count > 0 Then
                r = New Rectangle(xNext, yBase, wOne, m_ContainersMiddleCenter.Height)
                r.Offset(m_Rect.Location)
                m_ContainersMiddleCenter.Rect = r
                xNext += wOne + m_ContainersDistanceHorizontal
                yStd = Math.Max(yStd, m_ContainersMiddleCenter.Height)
            End If
            If m_ContainersMiddleRight.Count > 0 Then
                r = New Rectangle(xNext, yBase, wOne, m_ContainersMiddleRight.Height)
                r.Offset(m_Rect.Location)
                m_ContainersMiddleRight.Rect = r
                yStd = Math.Max(yStd, m_ContainersMiddleRight.Height)
            End If
            yBase += yStd + m_ContainersDistanceVertical
        End If

        ' Bottom
        If m_ContainersBottom.Count > 0 Then
            r = New Rectangle(m_ContainersLeftBorder, yBase, xBase, m_ContainersBottom.Height)
            r.Offset(m_Rect.Location)
            m_ContainersBottom.Rect = r
            yBase += m_ContainersBottom.Height + m_ContainersDistanceVertical
        End If

    End Sub

    ''' <summary>
    ''' Each sizer fills the horizontal gap between two neighbouring middle columns, is as tall as
    ''' the taller of the two, and starts at the row's top.
    ''' </summary>
    Private Sub ArrangeSizers()
        Dim h, w, yBase As Integer

        ' All three columns present gives two gaps; the local w here holds a height for the right
        ' gap, not a width.
        If m_ContainersMiddleCenter.Count > 0 AndAlso m_ContainersMiddleLeft.Count > 0 AndAlso m_ContainersMiddleRight.Count > 0 Then
            m_SizerLeftVisible = True
            m_SizerRightVisible = True
            h = Math.Max(m_ContainersMiddleLeft.Height, m_ContainersMiddleCenter.Height)
            w = Math.Max(m_ContainersMiddleRight.Height, m_ContainersMiddleCenter.Height)
            yBase = m_ContainersMiddleLeft.Rect.Top
            m_SizerLeft = New Rectangle(m_ContainersMiddleLeft.Rect.Right, yBase, m_ContainersMiddleCenter.Rect.Left - m_ContainersMiddleLeft.Rect.Right, h)
            m_SizerRight = New Rectangle(m_ContainersMiddleCenter.Rect.Right, yBase, m_ContainersMiddleRight.Rect.Left - m_ContainersMiddleCenter.Rect.Right, w)
        ElseIf m_ContainersMiddleCenter.Count = 0 AndAlso m_ContainersMiddleLeft.Count > 0 AndAlso m_ContainersMiddleRight.Count > 0 Then
            m_SizerLeftVisible = True
            m_SizerRightVisible = False
            h = Math.Max(m_ContainersMiddleLeft.Height, m_ContainersMiddleRight.Height)
            yBase = m_ContainersMiddleLeft.Rect.Top
            m_SizerLeft = New Rectangle(m_ContainersMiddleLeft.Rect.Right, yBase, m_ContainersMiddleRight.Rect.Left - m_ContainersMiddleLeft.Rect.Right, h)
        ElseIf m_ContainersMiddleLeft.Count > 0 AndAlso m_ContainersMiddleCenter.Count > 0 Then
            m_SizerLeftVisible = True
            m_SizerRightVisible = False
            h = Math.Max(m_ContainersMiddleLeft.Height, m_ContainersMiddleCenter.Height)
            yBase = m_ContainersMiddleLeft.Rect.Top
            m_SizerLeft = New Rectangle(m_ContainersMiddleLeft.Rect.Right, yBase, m_ContainersMiddleCenter.Rect.Left - m_ContainersMiddleLeft.Rect.Right, h)
        ElseIf m_ContainersMiddleRight.Count > 0 AndAlso m_ContainersMiddleCenter.Count > 0 Then
            m_SizerLeftVisible = False
            m_SizerRightVisible = True
            w = Math.Max(m_ContainersMiddleCenter.Height, m_ContainersMiddleRight.Height)
            yBase = m_ContainersMiddleRight.Rect.Top
            m_SizerRight = New Rectangle(m_ContainersMiddleCenter.Rect.Right, yBase, m_ContainersMiddleRight.Rect.Left - m_ContainersMiddleCenter.Rect.Right, w)
        Else
            m_SizerLeftVisible = False
            m_SizerRightVisible = False
        End If
    End Sub

    ''' <summary>
    ''' Groups are drawn first and sizers last, so sizer outlines sit on top where they touch a
    ''' group outline.
    ''' </summary>
    Public Sub Paint(ByVal g As Graphics, ByVal Offset As Point)
        If m_ContainersTop.Count > 0 Then
            m_ContainersTop.Paint(g, Offset)
        End If
        If m_ContainersMiddleLeft.Count > 0 Then
            m_ContainersMiddleLeft.Paint(g, Offset)
        End If
        If m_ContainersMiddleCenter.Count > 0 Then
            m_ContainersMiddleCenter.Paint(g, Offset)
        End If
        If m_ContainersMiddleRight.Count > 0 Then
            m_ContainersMiddleRight.Paint(g, Offset)
        End If
        If m_ContainersBottom.Count > 0 Then
            m_ContainersBottom.Paint(g, Offset)
        End If
        If m_SizerLeftVisible Then
            PaintSizer(m_SizerLeft, g, Offset)
        End If
        If m_SizerRightVisible Then
            PaintSizer(m_SizerRight, g, Offset)
        End If
    End Sub

    ''' <summary>
    ''' Offset moves the stored rectangle into the caller's drawing coordinates at paint time,
    ''' leaving the stored rectangle unchanged.
    ''' </summary>
    Private Sub PaintSizer(ByVal Rect As Rectangle, ByVal g As Graphics, ByVal Offset As Point)
        Dim r As System.Drawing.Rectangle = Rect
        r.Offset(Offset)
        ' DrawRectangle covers Width + 1 by Height + 1 pixels, so shrinking by one keeps the
        ' outline inside the rectangle's bounds.
        r.Width -= 1
        r.Height -= 1
        g.DrawRectangle(Pens.Yellow, r)
    End Sub


End Class

''' <summary>
''' A band of fixed height whose Rect ObjectTab assigns from outside and which draws itself as a red
''' outline.
''' </summary>
Public Class DashContainers

    Friend Sub New(ByVal Height As Integer)
        m_Height = Height
    End Sub

    Private m_Rect As Rectangle
    Friend Property Rect() As Rectangle
        Get
            Return m_Rect
        End Get
        Set(ByVal value As Rectangle)
            m_Rect = value
        End Set
    End Property

    Private m_Height As Integer

    Friend Sub Paint(ByVal g As Graphics, ByVal Offset As Point)
        Dim r As System.Drawing.Rectangle = m_Rect
        r.Offset(Offset)
        r.Width -= 1
        r.Height -= 1
        g.DrawRectangle(Pens.Red, r)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return 1
        End Get
    End Property

    Public ReadOnly Property Height() As Integer
        Get
            Return m_Height
        End Get
    End Property

End Class

Public Class ExtendedFormHost
    Inherits FormHost

    Friend WithEvents m_Form As BW2Form
    ''' <summary>
    ''' True once OnLoadSettings has read stored bounds; then m_UserPos, m_UserSize and m_UserMax
    ''' take precedence over the designed size and position.
    ''' </summary>
    Friend m_UseUser As Boolean
    Friend m_UserSize As Size
    Friend m_UserPos As Point
    Friend m_UserMax As Boolean
    Friend m_AllowTopMost As Boolean
    Friend m_ShowAsDialog As Boolean
    Friend m_ModalItems As New Hashtable
    ''' <summary>
    ''' Set by ShowForm so the next Activated event runs the one-time initial focus logic.
    ''' </summary>
    Private m_firsttime As Boolean = False

    ''' <summary>
    ''' The base reads the layout first, so m_FormSize, m_FormMinSize and the Allow flags used below
    ''' already hold the layout's values.
    ''' </summary>
    Protected Overrides Sub OnSetLayout(ByVal reader As System.IO.BinaryReader)
        MyBase.OnSetLayout(reader)

        ' Stored user size wins, but an axis that may not be resized falls back to the designed
        ' size, and a minimum larger than the designed size wins over both: designed 300x200 with
        ' minimum 400x300 gives 400x300.
        Dim useSize As Size = m_FormSize
        If m_UseUser Then
            useSize = m_UserSize
        End If
        If Not m_AllowSizeHorizontal Then
            useSize.Width = m_FormSize.Width
        End If
        If Not m_AllowSizeVertical Then
            useSize.Height = m_FormSize.Height
        End If
        If m_FormMinSize.Width > m_FormSize.Width Then
            useSize.Width = m_FormMinSize.Width
        End If
        If m_FormMinSize.Height > m_FormSize.Height Then
            useSize.Height = m_FormMinSize.Height
        End If
        m_Form.SetNCButtons(m_AllowMaximize, m_AllowMinimize, m_AllowHide, m_AllowTopMost)
        m_Form.Size = useSize

        SetCaption()

        ' Set focus
        If BusinessItem Is Nothing OrElse BusinessItem.Activation Then
            ' Focus moves to this host only if the current focus control does not already sit on
            ' this form; a failure while walking container, host and form counts as not focused.
            Dim hasFocus As Boolean = False
            If FormHost.FocusControl IsNot Nothing Then
                Try
                    If FormHost.FocusControl.Container IsNot Nothing AndAlso FormHost.FocusControl.Container.Host IsNot Nothing Then
                        Dim f As BW2Form = TryCast(FormHost.FocusControl.Container.Host.GetForm, BW2Form)
                        If f IsNot Nothing AndAlso f.MainHost Is Me Then
                            hasFocus = True
                        End If
                    End If
                Catch
                End Try
            End If
            If Not hasFocus Then
                FormHost.FocusControl = Me
            End If
        End If

        ' Arrange form
        m_Form.Arrange()

        ' Inner focus is applied only after m_Form.Arrange, so it reaches controls at their final
        ' positions.
        If BusinessItem Is Nothing OrElse BusinessItem.Activation Then
            If FormHost.FocusControl IsNot Nothing Then
                FormHost.FocusControl.SetFocusInner()
            End If
        End If
    End Sub

    ''' <summary>
    ''' A login item always gets its fixed caption; otherwise the host's caption is used, falling
    ''' back to the business item's caption when empty and the item is still open.
    ''' </summary>
    Private Sub SetCaption()
        Dim caption As String
        If TypeOf (BusinessItem) Is LoginItem Then
            caption = "CYRIVO Login ..."
        Else
            caption = CurrentCaption
            If caption = "" AndAlso BusinessItem IsNot Nothing AndAlso Not BusinessItem.IsClosed Then
                caption = BusinessItem.GetCurrentCaption
            End If
        End If
        ' In edit mode the caption gets the text for key "Editmode" appended in brackets.
        If m_Editmode Then
            Dim c_e As String = BusinessItem.GetCaptionByKey("Editmode")
            caption += " [" & c_e & "]"
        End If
        If m_Form IsNot Nothing Then
            m_Form.Caption = caption
        End If
    End Sub

    Friend Property FormCaption() As String
        Get
            Return m_Form.Caption
        End Get
        Set(ByVal Value As String)
            m_Form.Caption = Value
        End Set
    End Property

    Public Overrides Property CurrentCaption() As String
        Get
            Return MyBase.CurrentCaption
        End Get
        Set(ByVal Value As String)
            MyBase.CurrentCaption = Value
            ' The stored value is read back from the base before being pushed to the window, so
            ' the window shows whatever the base kept.
            FormCaption = MyBase.CurrentCaption
        End Set
    End Property


    Public Overrides Property CurrentIcon() As System.Drawing.Icon
        Get
            Return m_Form.TitleIcon
        End Get
        Set(value As System.Drawing.Icon)
            ' Setting Nothing is ignored, so the window keeps its previous title icon.
            If value IsNot Nothing Then
                m_Form.TitleIcon = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The record is Int32 format number 1, Boolean maximized, then Int32 X, Y, Width, Height;
    ''' OnLoadSettings reads the same order. Items whose object ID is 0 store nothing.
    ''' </summary>
    Protected Overrides Sub OnSaveSettings()
        If BusinessItem.BusinessObject.ID <> 0 Then
            Dim ms As New MemoryStream
            Dim bw As New BinaryWriter(ms)
            bw.Write(1)
            ' While maximized the window's own bounds are the maximized ones, so the remembered
            ' normal bounds are saved with the flag instead.
            If m_Form.Maximized Then
                bw.Write(True)
                bw.Write(m_UserPos.X)
                bw.Write(m_UserPos.Y)
                bw.Write(m_UserSize.Width)
                bw.Write(m_UserSize.Height)
            Else
                bw.Write(False)
                ' A minimized window reports placeholder bounds, so the remembered bounds are
                ' saved here too.
                If m_Form.WindowState = FormWindowState.Minimized Then
                    bw.Write(m_UserPos.X)
                    bw.Write(m_UserPos.Y)
                    bw.Write(m_UserSize.Width)
                    bw.Write(m_UserSize.Height)
                Else
                    bw.Write(m_Form.Location.X)
                    bw.Write(m_Form.Location.Y)
                    bw.Write(m_Form.Size.Width)
                    bw.Write(m_Form.Size.Height)
                End If
            End If
            UserSettings.SetValue("Ext", ms.ToArray)
            bw.Close()
            ms.Close()
        End If
    End Sub

    ''' <summary>
    ''' Reads the record written by OnSaveSettings; the format number is read but not checked. A
    ''' truncated record makes BinaryReader throw before m_UseUser is set.
    ''' </summary>
    Protected Overrides Sub OnLoadSettings()
        If BusinessItem.BusinessObject.ID <> 0 Then
            Dim bts() As Byte = UserSettings.GetBytes("Ext")
            If bts IsNot Nothing AndAlso bts.Length <> 0 Then
                Dim ms As New MemoryStream(bts)
                Dim br As New BinaryReader(ms)
                Dim v As Integer = br.ReadInt32
                m_UserMax = br.ReadBoolean
                m_UserPos = New Point(br.ReadInt32, br.ReadInt32)
                m_UserSize = New Size(br.ReadInt32, br.ReadInt32)
                br.Close()
                ms.Close()
                m_UseUser = True
            End If
        End If
    End Sub

    Private Sub ArrangeForm()
        m_Form.ReArrange()
    End Sub


    Friend Sub New(ByVal Container As ControlContainer, ByVal Form As BW2Form, ByRef BusinessItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem, ByVal controlDataProvider As IControlDataProvider)
        MyBase.New(Container, BusinessItem, controlDataProvider)
        MyBase.EditItemGUID = "00fd8947-ff3b-4094-9055-36f8b338fa0e"
        m_Form = Form
        ' Default minimum window size; the layout can replace it in the base's OnSetLayout.
        m_FormMinSize = New Size(400, 300)
    End Sub


    ''' <summary>
    ''' The outer and inner panels follow the current style's "Container" colour whenever the design
    ''' style changes.
    ''' </summary>
    Public Overrides Sub OnDesignStyleChanged()
        MyBase.OnDesignStyleChanged()
        If m_Outer IsNot Nothing Then
            m_Outer.BackColor = OblaTec.BW2Browser.Application.CurrentInstance.CurrentStyle.Colors.GetColor("Container")
        End If
        If m_Inner IsNot Nothing Then
            m_Inner.BackColor = OblaTec.BW2Browser.Application.CurrentInstance.CurrentStyle.Colors.GetColor("Container")
        End If
    End Sub


    Public Overrides ReadOnly Property ShowingAsDialog() As Boolean
        Get
            Return m_ShowAsDialog
        End Get
    End Property

    Public Sub ShowForm(Optional ByVal Dialog As Boolean = False)
        ShowForm(Dialog, Nothing)
    End Sub

    ''' <summary>
    ''' shownAction runs once, on the first Shown event after this call, and receives the form.
    ''' </summary>
    Friend Sub ShowForm(ByVal Dialog As Boolean, ByVal shownAction As System.Action(Of Object))
        If shownAction IsNot Nothing Then
            Dim shownHandler As EventHandler = Nothing
            ' The handler is declared as Nothing first so the lambda can refer to itself and
            ' remove itself before invoking the action.
            shownHandler = Sub(sender As Object, args As EventArgs)
                               Dim f As System.Windows.Forms.Form = DirectCast(sender, System.Windows.Forms.Form)
                               RemoveHandler f.Shown, shownHandler
                               shownAction.Invoke(f)
                           End Sub
            AddHandler m_Form.Shown, shownHandler
        End If

        ' A login window ignores stored bounds, stays out of the taskbar and opens centred on
        ' screen.
        If TypeOf (BusinessItem) Is LoginItem Then
            m_UseUser = False
            m_UserMax = False
            m_Form.ShowInTaskbar = False
            m_Form.StartPosition = FormStartPosition.CenterScreen
            SetCaption()
        End If

        Dim app As OblaTec.BW2Browser.Application = BusinessItem.Application
        If m_UseUser Then
            If Not m_UserMax Then
                ' Stored position is applied directly, and a stored size below the minimum is
                ' raised to it on each axis.
                m_Form.StartPosition = FormStartPosition.Manual
                m_Form.Location = m_UserPos
                If Not m_Form.Size.Equals(m_UserSize) Then
                    Dim s As Size = m_UserSize
                    If s.Width < m_FormMinSize.Width Then
                        s.Width = m_FormMinSize.Width
                    End If
                    If s.Height < m_FormMinSize.Height Then
                        s.Height = m_FormMinSize.Height
                    End If
                    m_Form.Size = s
                End If
            End If
            ' If the window's centre is outside the working area, it is centred instead; Math.Max
            ' keeps the top-left on screen, so a 2000x800 window on a 1920x1040 area goes to (0,
            ' 120), not (-40, 120).
            Dim sr As Rectangle = Screen.FromControl(m_Form).WorkingArea
            If Not (sr.Contains(m_Form.Location.X + m_Form.Size.Width \ 2, m_Form.Location.Y + m_Form.Size.Height \ 2)) Then
                m_Form.StartPosition = FormStartPosition.CenterScreen
                Dim swr As Rectangle = Screen.FromControl(m_Form).WorkingArea
                m_Form.Location = New Point(Math.Max(swr.X, swr.X + (swr.Width - m_Form.Size.Width) \ 2), Math.Max(swr.Y, swr.Y + (swr.Height - m_Form.Size.Height) \ 2))
            End If
        End If
        ' The form is moved to the saved position before MaximizeForm is called; the modeless path
        ' calls MaximizeForm again after Show.
        If m_UserMax Then
            m_Form.Location = m_UserPos
            m_Form.MaximizeForm(False)
        End If
        m_firsttime = True
        ProcessVisibility()
        ArrangeHost()
        ' m_ShowAsDialog is true only while the modal loop runs, which is what ShowingAsDialog
        ' reports.
        If Dialog Then
            m_ShowAsDialog = True
            Dim h As FormHost = Nothing
            If BusinessItem.m_Parent IsNot Nothing Then
                h = BusinessItem.m_Parent.Host
                ' Walks up parent hosts to the nearest ExtendedFormHost to use as owner; a host
                ' that is its own container item's host ends the walk with no owner.
                While h IsNot Nothing AndAlso Not (TypeOf (h) Is ExtendedFormHost)
                    If h.Equals(h.Container.BusinessItem.Host) Then
                        h = Nothing
                    Else
                        h = h.Container.BusinessItem.Host
                    End If
                End While
            End If
            If h IsNot Nothing Then
                Dim c As ControlContainer = FormHost.ActiveContainer
                ' ShowDialog throws on a form that is already visible, so the window is hidden
                ' first.
                If m_Form.Visible Then
                    m_Form.Visible = False
                End If
                ' A top-most owner would otherwise cover its dialog, so the dialog inherits
                ' TopMost.
                If CType(h, ExtendedFormHost).m_Form.TopMost Then
                    m_Form.TopMost = True
                End If
                ' The hourglass count is forced to 1 before EndHourglass and set to one below the
                ' saved value before Hourglass; the Finally block runs that second step even if
                ' ShowDialog throws.
                Dim hc As Integer = app.m_HourglassCount
                app.m_HourglassCount = 1
                app.EndHourglass()
                Try
                    m_Form.ShowDialog(CType(h, ExtendedFormHost).m_Form)
                Finally
                    app.m_HourglassCount = hc - 1
                    app.Hourglass()
                End Try
                ' After the dialog closes, the owner is reactivated and the active container
                ' captured before the dialog is put back.
                CType(h, ExtendedFormHost).m_Form.Activate()
                FormHost.ActiveContainer = c
            Else
                Dim hc As Integer = app.m_HourglassCount
                app.m_HourglassCount = 1
                app.EndHourglass()
                Try
                    m_Form.ShowDialog()
                Finally
                    app.m_HourglassCount = hc - 1
                    app.Hourglass()
                End Try
            End If
            m_ShowAsDialog = False
        Else
            ' The modeless path also ends the hourglass, but it does not restore the previous
            ' count.
            app.m_HourglassCount = 1
            app.EndHourglass()
            m_Form.Show()
            If m_UserMax Then
                m_Form.MaximizeForm(False)
            Else
                ' Without stored settings, the bounds the window actually opened with become the
                ' user bounds that later saves and exports use.
                If Not m_UseUser Then
                    m_UserPos = m_Form.Location
                    m_UserSize = m_Form.Size
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Disposal of the window is handed to the application to run later, not performed here.
    ''' </summary>
    Friend Sub HideForm()
        OblaTec.BW2Browser.Application.CurrentInstance.DisposeControlLater(m_Form)
    End Sub

    Public Property TopMost() As Boolean
        Get
            Return m_Form.TopMost
        End Get
        Set(ByVal Value As Boolean)
            m_Form.TopMost = Value
        End Set
    End Property

    Public Sub BringToFront()
        m_Form.BringToFront()
    End Sub

    ''' <summary>
    ''' Sizing is reported while either the host or its window is being sized.
    ''' </summary>
    Protected Overrides Function GetSizing() As Boolean
        Return (Sizing OrElse m_Form.Sizing)
    End Function

    ''' <summary>
    ''' Events are pumped until the layout is ready so the edit mode switch never runs against a
    ''' half-built layout.
    ''' </summary>
    Protected Overrides Sub OnSetEditmode(ByVal Value As Boolean)
        While Not m_LayoutReady
            Me.Application.DoEvents(True)
        End While
        ' The current window size becomes the designed size before switching, so a size set by the
        ' user is what edit mode starts from.
        If m_Form IsNot Nothing Then
            m_FormSize = m_Form.Size
        End If

        If Editmode <> Value Then

            m_Editmode = Value

            If Style = FormHostStyle.Chain Then
                ' In chain style, entering edit mode with only not-to-save containers adds one, so
                ' there is always a container to edit; errors from SetEditmode are ignored.
                If Value AndAlso Containers.Count - Containers.NotToSaves.Count = 0 Then
                    Containers.Add()
                End If
                Try
                    Containers.SetEditmode(m_Editmode)
                Catch
                End Try
            ElseIf Style > FormHostStyle.None Then
                Dim i As Integer
                For i = 0 To m_Containers.GetUpperBound(0)
                    m_Containers(i).Editmode = Value
                Next
            End If

            If m_Editmode Then
                ' Focus held by a control of this host moves to the host itself while editing.
                If FormHost.FocusControl IsNot Nothing Then
                    If FormHost.FocusControl.Container.Host Is Me Then
                        FormHost.FocusControl = Me
                    End If
                End If
                SetCaption()
                Dim objectVersion = BusinessItem.BusinessObject.Version
                ' m_HostsToEdit lists hosts in edit mode; the edit item is created only when none
                ' exists yet, and this waits until its layout is ready.
                m_HostsToEdit.Add(Me, Me)
                If m_EditItem Is Nothing Then
                    m_EditItem = DirectCast(BusinessItem.CreateItem("ab59c7dc-26d1-44d8-98ec-1ab615ac4aa9", False), EditLayoutBusinessItem)
                    m_EditItem.Show()
                    While Not m_EditItem.Host.m_LayoutReady
                        Me.Application.DoEvents(True)
                    End While
                End If
                BusinessItem.CallOnEnterEditmode()
                AddHandler BusinessItem.LeaveEditmode, AddressOf MetaLeaveEditmode
            Else
                SetCaption()
                ' On leaving, the handler is removed and this host unregistered; once the
                ' collection is empty the edit item is closed and released.
                RemoveHandler BusinessItem.LeaveEditmode, AddressOf MetaLeaveEditmode
                m_HostsToEdit.Remove(Me)
                If m_HostsToEdit.Count = 0 AndAlso m_EditItem IsNot Nothing Then
                    m_EditItem.Close()
                    m_EditItem = Nothing
                End If
                ' While the item is hiding, the selection is cleared through the field, not the
                ' SelectedControl property.
                If Not BusinessItem.m_Hiding Then
                    SelectedControl = Nothing
                Else
                    m_SelectedControl = Nothing
                End If
                ' An item with a meta parent is an editing copy: its settings replace the
                ' parent's, the parent lays out again, and the copy closes, returning before the
                ' final Arrange.
                If BusinessItem.m_MetaParent IsNot Nothing Then
                    If Not BusinessItem.m_MetaParent.Disposed AndAlso Not BusinessItem.m_MetaParent.BusinessItem.m_Hiding Then
                        BusinessItem.m_MetaParent.Clear()
                        Clear()
                        BusinessItem.m_MetaParent.BusinessItem.UserSettings.Reset()
                        BusinessItem.UserSettings.CopyTo(BusinessItem.m_MetaParent.BusinessItem.UserSettings)
                        BusinessItem.m_MetaParent.BusinessItem.SetLayout()
                    End If
                    BusinessItem.CallOnLeaveEditmode()
                    BusinessItem.Close()
                    Exit Sub
                Else
                    ' Without a meta parent, the host clears and lays out again, unless the item
                    ' is hiding; the leave notification goes out in both cases.
                    If Not BusinessItem.m_Hiding Then
                        Clear()
                        BusinessItem.SetLayout()
                        BusinessItem.CallOnLeaveEditmode()
                    Else
                        BusinessItem.CallOnLeaveEditmode()
                    End If
                End If
            End If
        End If
        ' Runs after entering edit mode, and after leaving it when there is no meta parent.
        m_Form.Arrange()
    End Sub

    Private Sub MetaLeaveEditmode(ByVal sender As BusinessItem)
        SetEditmode(False)
    End Sub

    Friend Sub SetFormFocus()
        m_Form.Focus()
    End Sub

    ''' <summary>
    ''' In edit mode with the host itself selected, window resizes are written to the edit item's
    ''' FormSize properties as text and to FormSize; m_SetSize is raised during the update, and
    ''' errors are ignored.
    ''' </summary>
    Private Sub m_Form_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Form.Resize
        Try
            If (Editmode) AndAlso (SelectedControl Is Me) Then
                m_SetSize = True
                m_EditItem.CurrentItem.Properties("FormSize.Width").Value = CStr(m_Form.Width)
                m_EditItem.CurrentItem.Properties("FormSize.Height").Value = CStr(m_Form.Height)
                FormSize = m_Form.Size
                m_SetSize = False
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The window's title bar buttons are refreshed only on a real change, always with all four
    ''' current flags.
    ''' </summary>
    Public Overrides Property AllowMaximize() As Boolean
        Get
            Return m_AllowMaximize
        End Get
        Set(ByVal Value As Boolean)
            If m_AllowMaximize = Value Then
                Exit Property
            End If
            m_AllowMaximize = Value
            m_Form.SetNCButtons(m_AllowMaximize, m_AllowMinimize, m_AllowHide, m_AllowTopMost)
        End Set
    End Property

    Public Overrides Property AllowMinimize() As Boolean
        Get
            Return m_AllowMinimize
        End Get
        Set(ByVal Value As Boolean)
            If m_AllowMinimize = Value Then
                Exit Property
            End If
            m_AllowMinimize = Value
            m_Form.SetNCButtons(m_AllowMaximize, m_AllowMinimize, m_AllowHide, m_AllowTopMost)
        End Set
    End Property

    Public Overrides Property AllowHide() As Boolean
        Get
            Return m_AllowHide
        End Get
        Set(ByVal Value As Boolean)
            If m_AllowHide = Value Then
                Exit Property
            End If
            m_AllowHide = Value
            m_Form.SetNCButtons(m_AllowMaximize, m_AllowMinimize, m_AllowHide, m_AllowTopMost)
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other Allow properties, this one refreshes the buttons even when the value is
    ''' unchanged.
    ''' </summary>
    Public Property AllowTopMost() As Boolean
        Get
            Return m_AllowTopMost
        End Get
        Set(ByVal Value As Boolean)
            m_AllowTopMost = Value
            m_Form.SetNCButtons(m_AllowMaximize, m_AllowMinimize, m_AllowHide, m_AllowTopMost)
        End Set
    End Property

    ''' <summary>
    ''' The window is resized only when the size changes, using the value the base actually stored.
    ''' </summary>
    Protected Overrides Property pFormSize() As Size
        Get
            Return MyBase.pFormSize
        End Get
        Set(ByVal Value As Size)
            If Not m_FormSize.Equals(Value) Then
                MyBase.pFormSize = Value
                m_Form.Size = MyBase.pFormSize
            End If
        End Set
    End Property

    Public Overrides Property CaptionKey() As String
        Get
            Return MyBase.CaptionKey
        End Get
        Set(ByVal Value As String)
            If MyBase.CaptionKey <> Value Then
                MyBase.CaptionKey = Value
                SetCaption()
            End If
        End Set
    End Property

    Public Overrides Property ShowToolBar() As Boolean
        Get
            Return MyBase.ShowToolBar
        End Get
        Set(ByVal Value As Boolean)
            ' A visibility change resizes the host first, so the window rearranges around the new
            ' toolbar space.
            If Not (m_ShowToolBar = Value) Then
                m_ShowToolBar = Value
                m_Toolbar.Visible = MyBase.ShowToolBar
                OnResize(Position, Size)

                ArrangeForm()
            End If
        End Set
    End Property

    Public Overrides Property ShowStatusBar() As Boolean
        Get
            Return MyBase.ShowStatusBar
        End Get
        Set(ByVal Value As Boolean)
            ' No change check here: every assignment resizes the host and rearranges the window.
            m_ShowStatusBar = Value
            m_StatusBar.Visible = MyBase.ShowStatusBar
            OnResize(Position, Size)
            ArrangeForm()
        End Set
    End Property

    ''' <summary>
    ''' Only the first activation after ShowForm sets the initial focus, and only if nothing is
    ''' focused or the host itself is; errors are ignored.
    ''' </summary>
    Private Sub m_Form_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Form.Activated
        Try
            If m_firsttime Then
                m_firsttime = False
                If FormHost.FocusControl Is Nothing OrElse FormHost.FocusControl Is Me Then
                    FormHost.ActiveContainer = Nothing
                    SetFirstFocus(False)
                End If
            End If
        Catch
        End Try
    End Sub

    Protected Overrides Sub OnHostInit()
        MyBase.OnHostInit()
        InitHost(True)
    End Sub

    ''' <summary>
    ''' The visibility event follows the window's own Visible changes; errors from handlers are
    ''' ignored.
    ''' </summary>
    Private Sub m_Form_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Form.VisibleChanged
        Try
            RaiseVisibilityEvent()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The exported size is the user bounds, not the designed size. These attributes come before
    ''' the base call because XmlTextWriter accepts attributes only before element content.
    ''' </summary>
    Public Overrides Sub ExportLayout(ByVal tw As System.Xml.XmlTextWriter, ByVal Context As OblaTec.BW2Browser.BusinessObjects.ExportContext)
        tw.WriteAttributeString("Width", CStr(m_UserSize.Width))
        tw.WriteAttributeString("Height", CStr(m_UserSize.Height))
        If m_Pattern IsNot Nothing Then
            tw.WriteAttributeString("PatternGuid", m_Pattern.GUID)
        End If

        MyBase.ExportLayout(tw, Context)
    End Sub

End Class

End Namespace
