Partial Class TooltipForm
    Inherits System.Windows.Forms.Form

    Friend m_Panel As New System.Windows.Forms.FlowLayoutPanel()
    Private components As System.ComponentModel.IContainer = New System.ComponentModel.Container()

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If (disposing AndAlso (Not (components) Is Nothing)) Then
            components.Dispose()
        End If

        MyBase.Dispose(disposing)
    End Sub

End Class
