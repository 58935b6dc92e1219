Namespace Forms
Partial Class PopupBannerForm

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)

        On Error Resume Next
        m_portal = Nothing

        If img1 IsNot Nothing Then
            img0.Dispose()
            img1.Dispose()
            img2.Dispose()
            img3.Dispose()
            img4.Dispose()
        End If

        If m_icon IsNot Nothing Then m_icon.Dispose()
    End Sub

    Friend WithEvents LabelSubject As System.Windows.Forms.Label
    Friend WithEvents LabelBody As System.Windows.Forms.Label
    Friend WithEvents LabelFrom As System.Windows.Forms.Label
    Friend WithEvents TimerFade As System.Windows.Forms.Timer
    Friend WithEvents TimerAutoClose As System.Windows.Forms.Timer
    Friend WithEvents ButtonPin As BW2PictureBox
    Friend WithEvents LabelDate As System.Windows.Forms.Label

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.LabelSubject = New System.Windows.Forms.Label()
        Me.LabelBody = New System.Windows.Forms.Label()
        Me.LabelFrom = New System.Windows.Forms.Label()
        Me.TimerFade = New System.Windows.Forms.Timer(Me.components)
        Me.TimerAutoClose = New System.Windows.Forms.Timer(Me.components)
        Me.ButtonPin = New OblaTec.BW2Browser.Forms.BW2PictureBox()
        Me.LabelDate = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'LabelSubject
        '
        Me.LabelSubject.BackColor = System.Drawing.Color.Transparent
        Me.LabelSubject.ForeColor = System.Drawing.Color.Black
        Me.LabelSubject.Location = New System.Drawing.Point(56, 28)
        Me.LabelSubject.Name = "LabelSubject"
        Me.LabelSubject.Size = New System.Drawing.Size(252, 13)
        Me.LabelSubject.TabIndex = 3
        Me.LabelSubject.Text = ""
        Me.LabelSubject.UseMnemonic = False
        '
        'LabelBody
        '
        Me.LabelBody.BackColor = System.Drawing.Color.Transparent
        Me.LabelBody.ForeColor = System.Drawing.Color.MediumBlue
        Me.LabelBody.Location = New System.Drawing.Point(56, 44)
        Me.LabelBody.Name = "LabelBody"
        Me.LabelBody.Size = New System.Drawing.Size(252, 26)
        Me.LabelBody.TabIndex = 2
        Me.LabelBody.Text = ""
        Me.LabelBody.UseMnemonic = False
        '
        'LabelFrom
        '
        Me.LabelFrom.BackColor = System.Drawing.Color.Transparent
        Me.LabelFrom.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelFrom.ForeColor = System.Drawing.Color.Black
        Me.LabelFrom.Location = New System.Drawing.Point(56, 8)
        Me.LabelFrom.Name = "LabelFrom"
        Me.LabelFrom.Size = New System.Drawing.Size(224, 13)
        Me.LabelFrom.TabIndex = 1
        Me.LabelFrom.Text = "Sender"
        Me.LabelFrom.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.LabelFrom.UseMnemonic = False
        '
        'TimerFade
        '
        Me.TimerFade.Interval = 20
        '
        'TimerAutoClose
        '
        Me.TimerAutoClose.Interval = 4000
        '
        'ButtonPin
        '
        Me.ButtonPin.BackColor = System.Drawing.Color.Transparent
        Me.ButtonPin.Location = New System.Drawing.Point(292, 8)
        Me.ButtonPin.Name = "ButtonPin"
        Me.ButtonPin.Size = New System.Drawing.Size(15, 15)
        Me.ButtonPin.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.ButtonPin.TabIndex = 5
        Me.ButtonPin.TabStop = False
        '
        'LabelDate
        '
        Me.LabelDate.BackColor = System.Drawing.Color.Transparent
        Me.LabelDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelDate.ForeColor = System.Drawing.Color.Black
        Me.LabelDate.Location = New System.Drawing.Point(4, 60)
        Me.LabelDate.Name = "LabelDate"
        Me.LabelDate.Size = New System.Drawing.Size(52, 13)
        Me.LabelDate.TabIndex = 1
        Me.LabelDate.Text = "dd HH:mm"
        Me.LabelDate.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        Me.LabelDate.UseMnemonic = False
        '
        'PopupBannerForm
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.Color.AliceBlue
        Me.ClientSize = New System.Drawing.Size(330, 75)
        Me.Controls.Add(Me.ButtonPin)
        Me.Controls.Add(Me.LabelSubject)
        Me.Controls.Add(Me.LabelBody)
        Me.Controls.Add(Me.LabelFrom)
        Me.Controls.Add(Me.LabelDate)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "PopupBannerForm"
        Me.Opacity = 0R
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
