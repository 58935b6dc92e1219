Namespace Forms

    ''' <summary>
    ''' The system commands of WM_SYSCOMMAND (wParam) used by the forms.
    ''' </summary>
    Friend Enum SC As Integer
        SC_SIZE = &HF000
        SC_MOVE = &HF010
        SC_MINIMIZE = &HF020
        SC_MAXIMIZE = &HF030
        SC_CLOSE = &HF060
        SC_RESTORE = &HF120
    End Enum

End Namespace
