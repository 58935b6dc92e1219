' A PictureBox that paints itself and validates the shared display for the dirty area before each
' paint. After disposal begins, incoming messages are traced and dropped. Exceptions from message
' handling are traced instead of propagating.
Option Explicit On
Option Strict On

Imports System.Windows.Forms

Namespace Forms

    Public Class BW2PictureBox
        Inherits PictureBox
        Implements IPrimeContextMenuControl
        Friend m_container As ControlContainer = Nothing
        Private m_disp As Boolean = False

        Public Sub New()
            SetStyle(ControlStyles.AllPaintingInWmPaint, True)
            SetStyle(ControlStyles.UserPaint, True)
        End Sub


        Protected Overrides Sub OnPaint(ByVal pe As PaintEventArgs)
            Try
                ' Errors from display validation are swallowed so that the base paint still runs.
                Control.ValidateAllDisplay(pe.ClipRectangle)
            Catch
            End Try
            MyBase.OnPaint(pe)
        End Sub

        Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
            If m_disp OrElse IsDisposed Then
                Trace.TraceError("WndProc is called for a disposed PictureBox. msg = " & CStr(m.Msg))
                Return
            End If
            Try
                MyBase.WndProc(m)
            Catch ex As Exception
                Trace.TraceError("An exception in PictureBox.WndProc " & ex.Message)
            End Try
        End Sub


        Public Overrides Function PreProcessMessage(ByRef msg As System.Windows.Forms.Message) As Boolean
            If m_disp OrElse IsDisposed Then
                Return False
            End If
            Try
                ' Key-down messages (WM_KEYDOWN) skip preprocessing and return False, so they go
                ' on to normal dispatch; other messages get the base behaviour.
                If msg.Msg <> &H100 Then Return MyBase.PreProcessMessage(msg)
                Return False
            Catch ex As Exception
                Return False
            End Try
        End Function

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' The m_disp flag makes any repeated Dispose call return at once.
            If Me.Disposing OrElse m_disp OrElse IsDisposed Then Return
            m_disp = True
            AllowDrop = False
            MyBase.Dispose(disposing)
        End Sub

        Protected Overrides Sub OnCreateControl()
            MyBase.OnCreateControl()
            ' Drop support is switched on only once the control has been created, and Dispose
            ' switches it off again.
            AllowDrop = True
        End Sub
    End Class

End Namespace
