''' <summary>
''' Marks a control that handles the context menu itself: a click on it does not close the menu
''' of the surrounding explorer.
''' </summary>
Public Interface IPrimeContextMenuControl
End Interface
