''' <summary>
''' Asks for the user name and password of a portal login.
''' </summary>
Public Class LoginForm
    Inherits Form

    Private ReadOnly m_UserName As New TextBox()
    ''' <summary>
    ''' The box masks what is typed on screen, but Password below returns the plain text as entered.
    ''' </summary>
    Private ReadOnly m_Password As New TextBox() With {.UseSystemPasswordChar = True}

    Public Sub New(portalName As String)
        Text = "Login - " & portalName
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        MaximizeBox = False
        MinimizeBox = False
        ' The dialog has a fixed 320 by 130 client area for two field rows and one button row, and
        ' FixedDialog with no maximize or minimize box keeps it at that size.
        ClientSize = New Size(320, 130)

        ' Labels go in column 0 and text boxes in column 1, with rows 0 and 1 for the fields and
        ' row 2 for the buttons.
        Dim layout As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .Padding = New Padding(8)}
        layout.Controls.Add(New Label() With {.Text = "User name", .AutoSize = True, .Anchor = AnchorStyles.Left}, 0, 0)
        layout.Controls.Add(m_UserName, 1, 0)
        layout.Controls.Add(New Label() With {.Text = "Password", .AutoSize = True, .Anchor = AnchorStyles.Left}, 0, 1)
        layout.Controls.Add(m_Password, 1, 1)
        m_UserName.Dock = DockStyle.Fill
        m_Password.Dock = DockStyle.Fill

        Dim ok As New Button() With {.Text = "OK", .DialogResult = DialogResult.OK}
        Dim cancel As New Button() With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
        ' With RightToLeft flow, the first control added sits at the right edge, so Cancel is
        ' rightmost and OK is to its left.
        Dim buttons As New FlowLayoutPanel() With {.FlowDirection = FlowDirection.RightToLeft, .Dock = DockStyle.Fill}
        buttons.Controls.Add(cancel)
        buttons.Controls.Add(ok)
        layout.Controls.Add(buttons, 0, 2)
        ' Spanning both columns lets the right-to-left buttons line up with the form's right edge
        ' rather than the label column.
        layout.SetColumnSpan(buttons, 2)
        Controls.Add(layout)
        ' Enter presses OK and Escape presses Cancel; since both buttons set DialogResult, either
        ' one closes the dialog and ShowDialog returns that value.
        AcceptButton = ok
        CancelButton = cancel
    End Sub

    ''' <summary>
    ''' Both properties return the text boxes' current text untrimmed, which is an empty string if
    ''' nothing was typed.
    ''' </summary>
    Public ReadOnly Property UserName As String
        Get
            Return m_UserName.Text
        End Get
    End Property

    Public ReadOnly Property Password As String
        Get
            Return m_Password.Text
        End Get
    End Property
End Class
