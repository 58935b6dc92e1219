Partial Public Class ApplicationMainForm

    Private Const WM_DESTROY As Integer = &H2
    Private Const WM_NCDESTROY As Integer = &H82

    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Messages arriving after Dispose has begun are dropped, because m_disp is set first,
        ' except the destroy messages, which the base class needs to release the handle.
        If (Not m_disp AndAlso Not IsDisposed) OrElse m.Msg = WM_DESTROY OrElse m.Msg = WM_NCDESTROY Then
            Try
                MyBase.WndProc(m)
            Catch ex As Exception
                'DoNothing
            End Try
        End If
    End Sub

End Class
