'File: ProgressItem.vb
'------------------------------------------------------------------------
' Description:
'	This item will display a progress bar with a Log Console. 
'   It's possible to have a Cancel button.
'------------------------------------------------------------------------

Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Tools

Namespace SystemSolution
''' <summary>
''' Drives a progress dialog with four text lines, an icon, a status-bar progress bar and optional
''' Cancel and Close buttons. Property setters store their values in fields and push them to the
''' host controls only while the item is visible. OnLayout applies all stored values and creates the
''' progress bar, so values set before the dialog shows are kept. The caption combines Title, Line1
''' and the percentage so progress can be followed there. Cancelling sets the flag, raises Cancel
''' and then either closes or offers Close depending on KeepOpenOptions; Done makes the same choice
''' on completion and reads the progress color DarkRed as failure.
''' </summary>
Public Class ProgressItem
    Inherits BusinessObjects.BusinessItem

    ''' <summary>
    ''' Raised once a cancel is applied, whether it comes from the Cancel button or from setting
    ''' Cancelled to True.
    ''' </summary>
    Public Shadows Event Cancel(ByVal ProgressItem As ProgressItem)

    Private m_line1 As String = ""
    Private m_line2 As String = ""
    Private m_line3 As String = ""
    Private m_line4 As String = ""
    Private m_icon As String = "msgbox2"
    Private m_iconTitle As String = "msgbox2"
    Private m_title As String = ""
    Private m_allowCancel As Boolean = False
    ''' <summary>
    ''' Flags that decide whether the dialog stays open after a cancel, after a successful run or
    ''' after a failed run.
    ''' </summary>
    Private m_keepOpenOptions As BackgroundProcessKeepOpenOptions
    ''' <summary>
    ''' Set by the Cancel button or by the Cancelled setter; OnCancel reads it to choose between
    ''' applying a cancel and re-enabling the button.
    ''' </summary>
    Private m_cancel As Boolean = False
    Private m_AskCancel As Boolean = False

    ''' <summary>
    ''' Declared WithEvents so StatusBarResized follows the host status bar once OnLayout assigns
    ''' it; setting it to Nothing in OnDispose detaches that handler.
    ''' </summary>
    Private WithEvents m_StatusBar As Controls.ToolBar
    ''' <summary>
    ''' Stays Nothing until OnLayout creates the bar, so before then the progress setters only store
    ''' their values.
    ''' </summary>
    Private m_progressMI As ProgressMenuItem
    Private m_progressValue As Double
    Private m_progressText As String
    ''' <summary>
    ''' DarkRed also serves as the failure marker in KeepOpenAfterProcessDone, so a run counts as
    ''' successful only after the color has been changed.
    ''' </summary>
    Private m_color As System.Drawing.Color = System.Drawing.Color.DarkRed
    ''' <summary>
    ''' Holds arbitrary caller data keyed by any object, reached through the default CustomItem
    ''' property.
    ''' </summary>
    Private m_custom As New Hashtable


    '*******************************************************************************************************************
#Region "BusinessItem"
    '*******************************************************************************************************************

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        Me.Activation = False
    End Sub

    Protected Overrides Sub OnDispose()
        m_StatusBar = Nothing
        m_progressMI = Nothing
        MyBase.OnDispose()
    End Sub

    ''' <summary>
    ''' With the flag set, the Cancel button is disabled and the dialog either offers Close (when
    ''' any keep-open flag is set) or closes, and then Cancel is raised. With the flag clear, for
    ''' example after setting Cancelled to False, the Cancel button is enabled again.
    ''' </summary>
    Protected Overridable Sub OnCancel()
        If m_cancel Then
            m_cancel = True
            Host.Control("ButtonCancel").Enabled = False
            If KeepOpenForAnyResult Then
                ShowCloseButton()
            Else
                Close()
            End If
            RaiseEvent Cancel(Me)
        Else
            Host.Control("ButtonCancel").Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Close after progress dialog was safely redrawn
    ''' </summary>
    Private Sub CallClose()
        ' Hiding the dialog and pumping pending messages before Close lets the screen redraw
        ' without the dialog; the item is then disposed.
        Hide()
        Me.Application.DoEvents(False)
        Close()
        Dispose()
    End Sub

    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()

        ' The setters skip control updates while the item is not visible, so every stored value is
        ' applied here.
        UpdateButtons()
        If m_title <> "" Then
            Host.CurrentCaption = m_title
        End If
        CType(Host.Control("LabelLine1"), Label).CurrentCaption = m_line1
        CType(Host.Control("LabelLine2"), Label).CurrentCaption = m_line2
        CType(Host.Control("LabelLine3"), Label).CurrentCaption = m_line3
        CType(Host.Control("LabelLine4"), Label).CurrentCaption = m_line4
        CType(Host.Control("Icon"), Picture).PictureKey = m_icon

        ' A title icon that cannot be loaded is ignored.
        Try
            Host.CurrentIcon = Me.GetIcon(m_iconTitle)
        Catch
        End Try
        Host.AllowHide = False

        ' The bar is made 15 pixels narrower than the status bar, and StatusBarResized keeps that
        ' margin.
        m_progressMI = Host.StatusBar.AddProgressBar("DownloadProgress", Host.StatusBar.Size.Width - 15, 0)
        m_progressMI.Color = m_color
        m_progressMI.CurrentCaption = m_progressText
        m_progressMI.Percent = m_progressValue

        ' Assigning the WithEvents field last attaches the resize handler to the status bar.
        m_StatusBar = Host.StatusBar
    End Sub
#End Region


    '*******************************************************************************************************************
#Region "Properties"
    '*******************************************************************************************************************

    ''' <summary>
    ''' Line 1 of labels
    ''' </summary>
    Public Property Line1() As String
        Get
            Return m_line1
        End Get
        Set(ByVal value As String)
            m_line1 = value
            If Visible Then
                CType(Host.Control("LabelLine1"), Label).CurrentCaption = m_line1
            End If
            UpdateTitle()
        End Set
    End Property

    ''' <summary>
    ''' Line 2 of labels
    ''' </summary>
    Public Property Line2() As String
        Get
            Return m_line2
        End Get
        Set(ByVal value As String)
            m_line2 = value
            If Visible Then
                CType(Host.Control("LabelLine2"), Label).CurrentCaption = m_line2
            End If
        End Set
    End Property

    ''' <summary>
    ''' Line 3 of labels
    ''' </summary>
    Public Property Line3() As String
        Get
            Return m_line3
        End Get
        Set(ByVal value As String)
            m_line3 = value
            If Visible Then
                CType(Host.Control("LabelLine3"), Label).CurrentCaption = m_line3
            End If
        End Set
    End Property

    ''' <summary>
    ''' Line 4 of labels
    ''' </summary>
    Public Property Line4() As String
        Get
            Return m_line4
        End Get
        Set(ByVal value As String)
            m_line4 = value
            If Visible Then
                CType(Host.Control("LabelLine4"), Label).CurrentCaption = m_line4
            End If
        End Set
    End Property

    ''' <summary>
    ''' Image key of the icon
    ''' </summary>
    Public Property Icon() As String
        Get
            Return m_icon
        End Get
        Set(ByVal value As String)
            m_icon = value
            If Visible Then
                CType(Host.Control("Icon"), Picture).PictureKey = m_icon
            End If
        End Set
    End Property

    ''' <summary>
    ''' Image key of the title icon
    ''' </summary>
    Public Property TitleIcon() As String
        Get
            Return m_iconTitle
        End Get
        Set(ByVal value As String)
            m_iconTitle = value
            ' Unlike the label setters, this applies the title icon whenever a host exists,
            ' whether or not the item is visible.
            If Host IsNot Nothing Then
                Host.CurrentIcon = Me.GetIcon(m_iconTitle)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Title caption
    ''' </summary>
    Public Property Title() As String
        Get
            Return m_title
        End Get
        Set(ByVal value As String)
            m_title = value
            UpdateTitle()
        End Set
    End Property

    ''' <summary>
    ''' Signals if user pressed cancel Button. Can be set to true when a cancel action is to be undertaken
    ''' </summary>
    Property Cancelled() As Boolean
        Get
            Return m_cancel
        End Get
        Set(ByVal value As Boolean)
            m_cancel = value
            ' Setting True applies a cancel like the Cancel button, but without the question;
            ' setting False re-enables the button.
            OnCancel()
        End Set
    End Property

    Property AllowCancel() As Boolean
        Get
            Return m_allowCancel
        End Get
        Set(ByVal value As Boolean)
            m_allowCancel = value
            UpdateButtons()
        End Set
    End Property

    Public Property AskOnCancel() As Boolean
        Get
            Return m_AskCancel
        End Get
        Set(ByVal value As Boolean)
            m_AskCancel = value
        End Set
    End Property

    Public Property KeepOpenOptions() As BackgroundProcessKeepOpenOptions
        Get
            Return m_keepOpenOptions
        End Get
        Set(value As BackgroundProcessKeepOpenOptions)
            m_keepOpenOptions = value
            UpdateButtons()
        End Set
    End Property

    Public Property ProgressPercent() As Double
        Get
            Return m_progressValue
        End Get
        Set(ByVal value As Double)
            m_progressValue = value
            If m_progressMI IsNot Nothing Then
                m_progressMI.Percent = m_progressValue
            End If
            ' The percentage appears in the caption, so the caption is rebuilt on each change.
            UpdateTitle()
        End Set
    End Property

    Public Property ProgressText() As String
        Get
            Return m_progressText
        End Get
        Set(ByVal value As String)
            m_progressText = value
            If m_progressMI IsNot Nothing Then
                m_progressMI.CurrentCaption = m_progressText
            End If
        End Set
    End Property

    Public Property ProgressColor() As System.Drawing.Color
        Get
            Return m_color
        End Get
        Set(ByVal value As System.Drawing.Color)
            m_color = value
            If m_progressMI IsNot Nothing Then
                m_progressMI.Color = m_color
            End If
        End Set
    End Property

    ''' <summary>
    ''' Retrieves or sets custom items to the progress
    ''' </summary>
    Default Public Property CustomItem(ByVal key As Object) As Object
        Get
            Return m_custom.Item(key)
        End Get
        Set(ByVal value As Object)
            ' Storing Nothing removes the key; because a missing key also reads back as Nothing,
            ' the two cases cannot be told apart.
            If value Is Nothing Then
                m_custom.Remove(key)
            Else
                m_custom.Item(key) = value
            End If
        End Set
    End Property

#End Region


    '*******************************************************************************************************************
#Region "Static-Methods"
    '*******************************************************************************************************************

    ''' <summary>
    ''' Update Text on Main window Caption to keep track of progress while minimized
    ''' </summary>
    Private Sub UpdateTitle()
        If Visible Then

            'Sets the title on the parent Host caption bar
            Dim title As String = m_title
            ' Builds "Title: Line1 NN%". Example: Title "Import", Line1 "Reading" and progress
            ' 42.3 give "Import: Reading 43%". The percent is rounded up and capped, so 150 shows
            ' as 100%, and a value of 0 leaves it out. Without a title the caption is just Line1
            ' and the percent.
            If title <> "" AndAlso m_line1 <> "" Then
                title &= ": "
            End If
            title &= m_line1
            If m_progressValue <> 0 Then
                title &= " " & CType(Math.Ceiling(Math.Min(m_progressValue, 100)), Integer) & "%"
            End If

            Host.CurrentCaption = title
        End If
    End Sub

    Private Sub UpdateButtons()
        If Visible Then

            'Hide cancel button if no cancel button wanted
            Host.AllowHide = False
            ' With cancelling allowed, Cancel is active and Close is disabled, and Close is shown
            ' only if the dialog stays open after a cancel. Without cancelling but with a
            ' keep-open flag, only a disabled Close is shown. With neither, the buttons keep their
            ' layout state.
            If AllowCancel Then
                Host.Control("ButtonCancel").Visible = True
                Host.Control("ButtonCancel").Enabled = True
                Host.Control("ButtonClose").Enabled = False
                Host.Control("ButtonClose").Visible = KeepOpenOptions.HasFlag(BackgroundProcessKeepOpenOptions.KeepOpenAfterCancel)
            ElseIf KeepOpenForAnyResult Then
                Host.Control("ButtonClose").Enabled = False
                Host.Control("ButtonClose").Visible = True
                Host.Control("ButtonCancel").Enabled = False
                Host.Control("ButtonCancel").Visible = False
            End If
        End If
    End Sub

    Protected Overrides Sub OnControlEvent(ByVal sender As Forms.Control, ByVal e As Forms.ControlEventArg)
        MyBase.OnControlEvent(sender, e)
        If e.Name = "Click" Then
            If sender.Name = "ButtonCancel" Then
                ' Answering No to CancelQuestion leaves the process running; any other answer
                ' cancels it.
                If AskOnCancel Then
                    Dim iDialog As IInteractive = Nortavex.ContainerFactory.GetItem(Of IInteractive)()
                    iDialog.Init(Me)

                    Dim askInfo As New AskInformationInfo(Of YesNoResult)() With {.Message = "CancelQuestion"}
                    If iDialog.Ask(askInfo) = YesNoResult.No Then
                        Exit Sub
                    End If
                End If

                m_cancel = True
                OnCancel()
            End If

            If sender.Name = "ButtonClose" Then
                ' Closing goes through Application.Invoke and CallClose, so the dialog is hidden
                ' and the screen redrawn before it is closed and disposed.
                Me.Application.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf CallClose), Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' StatusBar Resizing event when splitter moves.
    ''' </summary>
    Private Sub StatusBarResized(ByVal sender As Forms.Control, ByRef pos As Point, ByRef size As Size) Handles m_StatusBar.Resize
        Try
            ' Failures while resizing are ignored.
            CType(sender, Controls.ToolBar).Item("DownloadProgress").SetSize(size.Width - 15)
            CType(sender, Controls.ToolBar).Rearrange()
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Show the close button
    ''' </summary>
    Public Sub ShowCloseButton()
        If Visible Then
            ' Lets the host hide the dialog once Close is offered.
            Host.AllowHide = True
            If AllowCancel Then
                Host.Control("ButtonCancel").Visible = True
                Host.Control("ButtonCancel").Enabled = False ' This cancels any leftover thread
            End If
            Host.Control("ButtonClose").Enabled = True
            Host.Control("ButtonClose").Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Close automaticly after process is done
    ''' </summary>
    Public Sub Done()
        ' Without an Application, nothing happens.
        If Me.Application IsNot Nothing Then
            ' When the dialog stays open, a closed dialog is shown again and Close is enabled;
            ' otherwise the dialog closes the same way as with the Close button.
            If KeepOpenAfterProcessDone Then
                If IsClosed Then
                    Show()
                End If
                ShowCloseButton()
            Else
                Me.Application.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf CallClose), Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The base progress-bar members forward to ProgressPercent, ProgressText and visibility, so
    ''' generic progress code can drive this dialog.
    ''' </summary>
    Public Overrides Property ProgressBarPercent As Double
        Get
            Return Me.ProgressPercent
        End Get
        Set(value As Double)
            Me.ProgressPercent = value
        End Set
    End Property

    Public Overrides Property ProgressBarText As String
        Get
            Return Me.ProgressText
        End Get
        Set(value As String)
            Me.ProgressText = value
        End Set
    End Property

    Public Overrides Property ProgressBarVisible As Boolean
        Get
            Return Visible
        End Get
        Set(value As Boolean)
            If value Then
                Show()
            Else
                Hide()
            End If
        End Set
    End Property

    Private ReadOnly Property KeepOpenAfterProcessDone As Boolean
        Get
            ' True after a cancel with KeepOpenAfterCancel, or at exactly 100 percent when the
            ' color matches a flag: KeepOpenCompletedSuccess for any color other than DarkRed,
            ' KeepOpenCompletedFailed for DarkRed. Example: KeepOpenCompletedSuccess at 100
            ' percent with the default DarkRed color gives False, so Done closes the dialog.
            Return (Cancelled AndAlso KeepOpenOptions.HasFlag(BackgroundProcessKeepOpenOptions.KeepOpenAfterCancel)) OrElse
                (ProgressPercent = 100 AndAlso ((KeepOpenOptions.HasFlag(BackgroundProcessKeepOpenOptions.KeepOpenCompletedSuccess) AndAlso
                ProgressColor <> System.Drawing.Color.DarkRed) _
                OrElse (KeepOpenOptions.HasFlag(BackgroundProcessKeepOpenOptions.KeepOpenCompletedFailed) AndAlso ProgressColor = System.Drawing.Color.DarkRed)))
        End Get
    End Property

    Private ReadOnly Property KeepOpenForAnyResult As Boolean
        Get
            ' Any one of the three flags means the dialog may stay open, so UpdateButtons shows
            ' Close and OnCancel offers Close instead of closing.
            Return KeepOpenOptions.HasFlag(BackgroundProcessKeepOpenOptions.KeepOpenAfterCancel) OrElse
                KeepOpenOptions.HasFlag(BackgroundProcessKeepOpenOptions.KeepOpenCompletedSuccess) OrElse
                KeepOpenOptions.HasFlag(BackgroundProcessKeepOpenOptions.KeepOpenCompletedFailed)
        End Get
    End Property

#End Region


End Class
End Namespace
