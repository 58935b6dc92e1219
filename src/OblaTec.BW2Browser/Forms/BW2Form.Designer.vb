Namespace Forms
Partial Public Class BW2Form
    Inherits WindowsForm

#Region " Windows Form Designer generated code "

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            m_disp = True
            On Error Resume Next
            RemoveHandler Portal.CurrentInstance.DesignStyleChanged, AddressOf DesignStyleChanged
            m_BusinessItem = Nothing
            Me.Controls.Clear()
            If Not m_picMain Is Nothing Then
                m_picMain.Dispose()
            End If
            m_picMain = Nothing
            If Not m_DisplayChangedTimer Is Nothing Then
                m_DisplayChangedTimer.Dispose()
            End If
            m_DisplayChangedTimer = Nothing
            If Not m_IconTitle Is Nothing Then
                m_IconTitle = Nothing
            End If
            If Not m_Host Is Nothing Then
                m_Host.Dispose()
            End If
            m_Host = Nothing
            If Not m_MainContainer Is Nothing Then
                m_MainContainer.Dispose()
            End If
            m_MainContainer = Nothing
            m_oldContainer = Nothing
            m_oldFocusControl = Nothing
            If Not m_Draw Is Nothing Then
                m_Draw.Dispose()
            End If
            m_Draw = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.Container
    Friend WithEvents m_picMain As BW2PictureBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        SetStyle(ControlStyles.EnableNotifyMessage, False)
        SetStyle(ControlStyles.Selectable, False)
        Me.m_picMain = New BW2PictureBox
        Me.SuspendLayout()
        '
        'm_picMain
        '
        Me.m_picMain.Location = New System.Drawing.Point(8, 8)
        Me.m_picMain.Name = "picMain"
        Me.m_picMain.TabIndex = 1
        Me.m_picMain.TabStop = False
        Me.Controls.Add(Me.m_picMain)
        Me.ResumeLayout(False)
        Me.ControlBox = True

    End Sub

#End Region

End Class
End Namespace
