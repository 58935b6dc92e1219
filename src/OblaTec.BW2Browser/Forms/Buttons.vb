Namespace Forms

    ''' <summary>
    ''' The button a dialog item was closed with, as stored in its "Button" property: 0 when it
    ''' was cancelled or closed, 1 for OK.
    ''' </summary>
    Public Enum Buttons As Integer
        Cancel = 0
        OK = 1
    End Enum

End Namespace
