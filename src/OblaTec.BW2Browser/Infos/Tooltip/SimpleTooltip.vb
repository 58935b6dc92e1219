' Shows plain-text tooltips that close when the mouse leaves their control, or when a timer tick
' finds the cursor over the tooltip form. OnShow adds a MouseLeave handler to the current control
' and OnHide removes it, so each show is paired with exactly one subscription.
Namespace Infos.Tooltip
    ''' <summary>The Simple Tooltip to be used with all the GUIComponents for simple text content
    ''' </summary>
    Public Class SimpleTooltip : Inherits TooltipComponent.TextTooltip

        Private ReadOnly Property CurrentControl As Control
            Get
                Return Me.m_CurrentControl
            End Get
        End Property

        ''' <summary>
        ''' Its Tick event is handled by TimerElapsed, which the constructor attaches.
        ''' </summary>
        Private m_Timer As New Windows.Forms.Timer

        Private ReadOnly Property IsCurrentControlValid As Boolean
            Get
                Return CurrentControl IsNot Nothing AndAlso CurrentControl.IsDisposed = False
            End Get
        End Property

        Public Sub New()
            MyBase.New()
            Try
                ' The skin font is applied only when the start item is visible; any exception here
                ' leaves the base font in place.
                If Application.CurrentInstance.StartItem.Visible = True Then
                    MyBase.Font = OblaTec.BW2Browser.Skin.BW2Skin.Instance.ControlSkin.Font
                End If
            Catch
            End Try

            AddHandler Me.m_Timer.Tick, AddressOf TimerElapsed
        End Sub

        Protected Overrides Sub OnHide()
            ' Removes the handler added in OnShow, so repeated shows do not stack handlers on the
            ' same control.
            RemoveHandler CurrentControl.MouseLeave, AddressOf ControlMouseLeave
            CurrentControl.Refresh()
        End Sub

        Protected Overrides Sub OnShow()
            AddHandler CurrentControl.MouseLeave, AddressOf ControlMouseLeave
        End Sub

        Private Sub ControlMouseLeave(sender As Object, e As EventArgs)
            Me.CancelTimers()
            If MyBase.Form.Visible AndAlso IsCurrentControlValid Then
                Dim CurFrm As System.Windows.Forms.Form = CurrentControl.FindForm()
                Dim ActFrm As System.Windows.Forms.Form = System.Windows.Forms.Form.ActiveForm
                ' Hides when the control's form is not the active form, or when the cursor is
                ' outside the control's screen rectangle. A MouseLeave caused by moving into a
                ' child control, with the cursor still inside, keeps the tooltip open.
                If Not CurFrm Is ActFrm OrElse Not CurrentControl.RectangleToScreen(CurrentControl.ClientRectangle).Contains(Windows.Forms.Cursor.Position) Then
                    Me.Hide()
                End If
            End If
            Return
        End Sub

        Private Sub TimerElapsed(ByVal sender As Object, ByVal e As EventArgs)
            Try
                If MyBase.Form.Visible Then
                    ' Converts the cursor to form coordinates and hides when it lies inside the
                    ' tooltip's client area; any exception is ignored.
                    If MyBase.Form.ClientRectangle.Contains(MyBase.Form.PointToClient(Windows.Forms.Cursor.Position)) Then
                        Me.Hide()
                    End If
                End If
            Catch
            End Try
            Return
        End Sub
    End Class
End Namespace
