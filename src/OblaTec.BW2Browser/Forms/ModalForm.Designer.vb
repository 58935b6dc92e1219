Imports Nortavex

Namespace Forms
    Partial Class ModalForm
        Inherits System.Windows.Forms.Form

        'Form overrides dispose to clean up the component list.
        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
            MyBase.Dispose(disposing)
        End Sub

        'Required by the Windows Form Designer
        Private components As System.ComponentModel.IContainer

        'NOTE: The following procedure is required by the Windows Form Designer
        'It can be modified using the Windows Form Designer.  
        'Do not modify it using the code editor.
        Private WaitLabel As System.Windows.Forms.Label
        Private CloseTimer As System.Windows.Forms.Timer
        Private Sub InitializeComponent()
            Me.components = New System.ComponentModel.Container
            Me.CloseTimer = New System.Windows.Forms.Timer(Me.components)
            Me.WaitLabel = New System.Windows.Forms.Label
            Me.SuspendLayout()
            '
            'CloseTimer
            '
            Me.CloseTimer.Interval = 500
            Me.CloseTimer.Enabled = False
            AddHandler Me.CloseTimer.Tick, New EventHandler(AddressOf Me.CloseTimer_Tick)
            '
            'WaitLabel
            '
            Me.WaitLabel.AutoSize = True
            Me.WaitLabel.Location = New System.Drawing.Point(13, 13)
            Dim please As LocalizableMessage = New LocalizableMessage("WaitForOperationToComplete", "Please, wait...")
            Me.WaitLabel.Name = "Label1"
            Me.WaitLabel.Text = LocalizableMessageTranslator.Translate(please)
            Me.WaitLabel.AutoSize = True
            Me.WaitLabel.TabIndex = 0
            '
            'ModalForm
            '
            Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
            Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
            Me.AutoSize = True
            Me.ClientSize = New System.Drawing.Size(302, 39)
            Me.Controls.Add(Me.WaitLabel)
            Me.Name = "Form1"
            Me.Text = String.Empty
            Me.ControlBox = False
            Me.StartPosition = FormStartPosition.CenterParent
            Me.ResumeLayout(False)
            Me.PerformLayout()

        End Sub

    End Class
End Namespace
