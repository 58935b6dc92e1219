Imports OblaTec.BW2Browser.Controls.Products
Imports OblaTec.BW2Browser.Controls

Namespace Forms
Partial Class BalloonForm
    Inherits InactiveWindowsForm

    ''' <summary>
    ''' Clean up any resources being used.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If


            m_IconCloseActive = Nothing
            m_IconClosePassive = Nothing

            If Not m_FocusBrush Is Nothing Then
                m_FocusBrush.Dispose()
                m_FocusBrush = Nothing
            End If

            If Not m_PressedFocusBrush Is Nothing Then
                m_PressedFocusBrush.Dispose()
                m_PressedFocusBrush = Nothing
            End If

            If Not m_Draw Is Nothing Then
                m_Draw.Dispose()
                m_Draw = Nothing
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents RTFBox As System.Windows.Forms.RichTextBox
    Friend WithEvents picNC As BW2PictureBox
    ' NOTE: The following procedure is required by the Windows Form Designer
    ' It can be modified using the Windows Form Designer.
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.RTFBox = New System.Windows.Forms.RichTextBox()
        Me.picNC = New BW2PictureBox()
        Me.SuspendLayout()
        '
        'RTFBox
        '
        Me.RTFBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.RTFBox.Location = New System.Drawing.Point(8, 32)
        Me.RTFBox.Name = "RTFBox"
        Me.RTFBox.Size = New System.Drawing.Size(184, 136)
        Me.RTFBox.TabIndex = 0
        Me.RTFBox.Text = ""
        '
        'picNC
        '
        Me.picNC.Location = New System.Drawing.Point(8, 0)
        Me.picNC.Name = "picNC"
        Me.picNC.Size = New System.Drawing.Size(184, 24)
        Me.picNC.TabIndex = 1
        Me.picNC.TabStop = False
        Me.picNC.BackColor = Me.Skin.FormSkin.PicNCBackColor
        '
        'BalloonForm
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = Me.Skin.FormSkin.BackColor
        Me.ControlBox = False
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.picNC, Me.RTFBox})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "BalloonForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "BalloonForm"
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
