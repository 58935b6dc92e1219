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
        Private Label1 As System.Windows.Forms.Label
        Private Timer1 As System.Windows.Forms.Timer
        Private Sub InitializeComponent()
            Me.components = New System.ComponentModel.Container
            Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
            Me.Label1 = New System.Windows.Forms.Label
            Me.SuspendLayout()
            '
            'Timer1
            '
            Me.Timer1.Interval = 500
            Me.Timer1.Enabled = False
            AddHandler Me.Timer1.Tick, New EventHandler(AddressOf Me.Timer1_Tick)
            '
            'Label1
            '
            Me.Label1.AutoSize = True
            Me.Label1.Location = New System.Drawing.Point(13, 13)
            Dim please As LocalizableMessage = New LocalizableMessage("WaitForOperationToComplete", "Please, wait...")
            Me.Label1.Name = "Label1"
            Me.Label1.Text = LocalizableMessageTranslator.Translate(please)
            Me.Label1.AutoSize = True
            Me.Label1.TabIndex = 0
            '
            'ModalForm
            '
            Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
            Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
            Me.AutoSize = True
            Me.ClientSize = New System.Drawing.Size(302, 39)
            Me.Controls.Add(Me.Label1)
            Me.Name = "Form1"
            Me.Text = String.Empty
            Me.ControlBox = False
            Me.StartPosition = FormStartPosition.CenterParent
            Me.ResumeLayout(False)
            Me.PerformLayout()

        End Sub

    End Class
End Namespace
