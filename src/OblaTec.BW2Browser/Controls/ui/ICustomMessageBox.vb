Namespace Controls.ui

    ''' <summary>
    ''' A message box an application registers to replace the built-in one.
    ''' </summary>
    Public Interface ICustomMessageBox
        Inherits IMessageBox
    End Interface

End Namespace
