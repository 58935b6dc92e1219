Namespace Controls

    ''' <summary>
    ''' A push button of the framework's own controls: shows its translated caption, is drawn by
    ''' the skin and raises Click when the mouse is released over it while it is enabled.
    ''' </summary>
    <System.ComponentModel.DesignerCategory("ButtonControls")> Public Class Button
        Inherits Forms.Control
        Implements Forms.IButton

        Public Event Click(ByVal sender As Forms.Control) Implements Forms.IButton.Click

        ''' <summary>
        ''' Translation key of the caption; it is never Nothing, because the setter appends "" to
        ''' the value.
        ''' </summary>
        Private m_CaptionKey As String = ""
        ''' <summary>
        ''' The text OnRefresh draws: either the translation of m_CaptionKey or the text last set
        ''' through CurrentCaption.
        ''' </summary>
        Private m_CurrentCaption As String = ""
        ''' <summary>
        ''' Set by a left press while enabled. OnMouseUp needs it before it raises Click, and
        ''' OnMouseLeave clears it.
        ''' </summary>
        Private m_Pressed As Boolean = False
        Private m_Hover As Boolean = False

        Public Sub New(ByVal Container As Forms.ControlContainer)
            MyBase.New(Container)
            IsSizeableVertical = False
        End Sub

        Public Property CaptionKey() As String
            Get
                Return m_CaptionKey
            End Get
            Set(ByVal Value As String)
                ' In VB, Nothing compares equal to "", so setting Nothing while the key is empty
                ' changes nothing and does not redraw.
                If Not Value = m_CaptionKey Then
                    m_CaptionKey = Value & ""
                    SetCaption()
                    Refresh()
                End If
            End Set
        End Property

        ''' <summary>
        ''' The text shown. Setting it shows that text as it is (no translation) until CaptionKey
        ''' is set again.
        ''' </summary>
        Public Property CurrentCaption() As String
            Get
                Return m_CurrentCaption
            End Get
            Set(ByVal Value As String)
                m_CurrentCaption = Value & ""
                Refresh()
            End Set
        End Property

        Private Sub SetCaption()
            ' An empty key clears the shown text instead of looking up a translation.
            If m_CaptionKey = "" Then
                m_CurrentCaption = ""
            Else
                m_CurrentCaption = GetCaptionByKey(m_CaptionKey)
            End If
        End Sub

        Protected Overrides Sub OnPortalTranslationChanged(ByVal ID As Long, ByVal Key As String)
            ' Only a change to this button's own key, compared without case, retranslates the
            ' caption; with an empty key, every translation change is ignored.
            If m_CaptionKey <> "" AndAlso String.Equals(Key, m_CaptionKey, StringComparison.InvariantCultureIgnoreCase) Then
                SetCaption()
                Refresh()
            End If
        End Sub

        Protected Overrides Sub OnRefresh(ByVal Draw As Forms.Drawing)
            Dim state As Skin.ControlState = OblaTec.BW2Browser.Skin.ControlState.Inactive
            ' The states rank Disabled over Pressed over Hover, so a disabled button never looks
            ' pressed, even while m_Pressed is still set.
            If Not Enabled Then
                state = OblaTec.BW2Browser.Skin.ControlState.Disabled
            ElseIf m_Pressed Then
                state = OblaTec.BW2Browser.Skin.ControlState.Pressed
            ElseIf m_Hover Then
                state = OblaTec.BW2Browser.Skin.ControlState.Hover
            End If
            Dim rc As New Rectangle(New Point(), Size)
            Me.Skin.ControlSkin.DrawButton(Draw, rc, state)
            If m_CurrentCaption <> "" Then
                Dim font As Font = SystemFonts.DefaultFont
                Dim textSize As SizeF = Draw.GetGraphics().MeasureString(m_CurrentCaption, font)
                ' Centres the measured text. For example, 40 by 13 text in a 100 by 23 button
                ' starts at (30, 5).
                Dim pos As New PointF((rc.Width - textSize.Width) / 2.0F, (rc.Height - textSize.Height) / 2.0F)
                Me.Skin.ControlSkin.DrawTextPosition(Draw, pos, m_CurrentCaption, font)
            End If
        End Sub

        Protected Overrides Sub OnMouseDown(ByVal x As Integer, ByVal y As Integer, ByVal Buttons As System.Windows.Forms.MouseButtons)
            If Enabled AndAlso Buttons = MouseButtons.Left Then
                m_Pressed = True
                Refresh()
            End If
        End Sub

        Protected Overrides Sub OnMouseUp(ByVal x As Integer, ByVal y As Integer)
            If Not m_Pressed Then Return
            m_Pressed = False
            Refresh()
            ' The release point is in the button's own coordinates, so only 0 to Width-1 and 0 to
            ' Height-1 count as inside. A release elsewhere just ends the press.
            If Enabled AndAlso x >= 0 AndAlso y >= 0 AndAlso x < Size.Width AndAlso y < Size.Height Then
                RaiseEvent Click(Me)
            End If
        End Sub

        ''' <summary>
        ''' Clicks the button from code, as the mouse would: only while it is enabled.
        ''' </summary>
        Public Sub DoClick()
            ' Unlike OnMouseUp, this needs no earlier press and shows no pressed state.
            If Enabled Then RaiseEvent Click(Me)
        End Sub

        Protected Overrides Sub OnMouseEnter()
            m_Hover = True
            Refresh()
        End Sub

        Protected Overrides Sub OnMouseLeave()
            m_Hover = False
            ' Clearing the press here means that dragging out and back in before releasing raises
            ' no Click.
            m_Pressed = False
            Refresh()
        End Sub

    End Class

End Namespace
