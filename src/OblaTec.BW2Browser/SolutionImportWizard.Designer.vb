<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SolutionImportWizard
Inherits System.Windows.Forms.Form

'Form overrides dispose to clean up the component list.
<System.Diagnostics.DebuggerNonUserCode()> _
Protected Overrides Sub Dispose(ByVal disposing As Boolean)
  If disposing AndAlso components IsNot Nothing Then
    components.Dispose()
  End If
  MyBase.Dispose(disposing)
End Sub
Friend WithEvents StepLabel As System.Windows.Forms.Label
Friend WithEvents Progress As System.Windows.Forms.ProgressBar
Friend WithEvents ProgressLabel As System.Windows.Forms.Label

'Required by the Windows Form Designer
Private components As System.ComponentModel.IContainer

'NOTE: The following procedure is required by the Windows Form Designer
'It can be modified using the Windows Form Designer.  
'Do not modify it using the code editor.
Friend WithEvents ListUsers As System.Windows.Forms.ListBox
Friend WithEvents ButtonKillSessions As System.Windows.Forms.Button
Friend WithEvents InfoText As System.Windows.Forms.RichTextBox
Friend WithEvents ButtonCancel As System.Windows.Forms.Button
<System.Diagnostics.DebuggerStepThrough()> _
Private Sub InitializeComponent()
  Me.ButtonCancel = New System.Windows.Forms.Button()
  Me.StepLabel = New System.Windows.Forms.Label()
  Me.Progress = New System.Windows.Forms.ProgressBar()
  Me.ProgressLabel = New System.Windows.Forms.Label()
  Me.ListUsers = New System.Windows.Forms.ListBox()
  Me.ButtonKillSessions = New System.Windows.Forms.Button()
  Me.InfoText = New System.Windows.Forms.RichTextBox()
  Me.ButtonContinue = New System.Windows.Forms.Button()
  Me.SuspendLayout()
  '
  'ButtonCancel
  '
  Me.ButtonCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
  Me.ButtonCancel.Location = New System.Drawing.Point(264, 256)
  Me.ButtonCancel.Name = "ButtonCancel"
  Me.ButtonCancel.Size = New System.Drawing.Size(80, 23)
  Me.ButtonCancel.TabIndex = 1
  '
  'StepLabel
  '
  Me.StepLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
              Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
  Me.StepLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
  Me.StepLabel.Location = New System.Drawing.Point(24, 16)
  Me.StepLabel.Name = "StepLabel"
  Me.StepLabel.Size = New System.Drawing.Size(312, 24)
  Me.StepLabel.TabIndex = 2
  '
  'Progress
  '
  Me.Progress.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
              Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
  Me.Progress.Location = New System.Drawing.Point(16, 224)
  Me.Progress.Name = "Progress"
  Me.Progress.Size = New System.Drawing.Size(328, 16)
  Me.Progress.TabIndex = 3
  '
  'ProgressLabel
  '
  Me.ProgressLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
              Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
  Me.ProgressLabel.Location = New System.Drawing.Point(16, 200)
  Me.ProgressLabel.Name = "ProgressLabel"
  Me.ProgressLabel.Size = New System.Drawing.Size(328, 16)
  Me.ProgressLabel.TabIndex = 4
  '
  'ListUsers
  '
  Me.ListUsers.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
              Or System.Windows.Forms.AnchorStyles.Left) _
              Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
  Me.ListUsers.Location = New System.Drawing.Point(16, 40)
  Me.ListUsers.Name = "ListUsers"
  Me.ListUsers.Size = New System.Drawing.Size(328, 147)
  Me.ListUsers.TabIndex = 6
  '
  'ButtonKillSessions
  '
  Me.ButtonKillSessions.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
  Me.ButtonKillSessions.Location = New System.Drawing.Point(40, 256)
  Me.ButtonKillSessions.Name = "ButtonKillSessions"
  Me.ButtonKillSessions.Size = New System.Drawing.Size(112, 23)
  Me.ButtonKillSessions.TabIndex = 7
  Me.ButtonKillSessions.Visible = False
  '
  'InfoText
  '
  Me.InfoText.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
              Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
  Me.InfoText.Location = New System.Drawing.Point(16, 40)
  Me.InfoText.Name = "InfoText"
  Me.InfoText.ReadOnly = True
  Me.InfoText.Size = New System.Drawing.Size(328, 144)
  Me.InfoText.TabIndex = 8
  Me.InfoText.Text = ""
  Me.InfoText.Visible = False
  '
  'ButtonContinue
  '
  Me.ButtonContinue.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
  Me.ButtonContinue.Location = New System.Drawing.Point(168, 256)
  Me.ButtonContinue.Name = "ButtonContinue"
  Me.ButtonContinue.Size = New System.Drawing.Size(80, 23)
  Me.ButtonContinue.TabIndex = 7
  Me.ButtonContinue.Text = "Continue"
  Me.ButtonContinue.Visible = False
  '
  'SolutionImportWizard
  '
  Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
  Me.ClientSize = New System.Drawing.Size(360, 294)
  Me.ControlBox = False
  Me.Controls.Add(Me.InfoText)
  Me.Controls.Add(Me.ButtonKillSessions)
  Me.Controls.Add(Me.ListUsers)
  Me.Controls.Add(Me.ProgressLabel)
  Me.Controls.Add(Me.Progress)
  Me.Controls.Add(Me.StepLabel)
  Me.Controls.Add(Me.ButtonCancel)
  Me.Controls.Add(Me.ButtonContinue)
  Me.MaximizeBox = False
  Me.MinimizeBox = False
  Me.Name = "SolutionImportWizard"
  Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
  Me.Text = "Solution Import Wizard"
  Me.ResumeLayout(False)

End Sub
Friend WithEvents ButtonContinue As Button
End Class
