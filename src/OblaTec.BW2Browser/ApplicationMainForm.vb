Partial Public Class ApplicationMainForm

    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Messages arriving after Dispose has begun are dropped, because m_disp is set first.
        If Not m_disp AndAlso Not IsDisposed Then
            Try
                MyBase.WndProc(m)
            Catch ex As Exception
                'DoNothing
            End Try
        End If
    End Sub

End Class
