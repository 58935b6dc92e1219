' A builder supplies the menu items for a given toolbar. Each item can add itself to a toolbar,
' handle a click by key, and be disposed.
Imports System

Namespace Controls.Toolbars
    Public Interface IToolbarBuilder
        Function GetItems(toolbar As ToolBar) As IEnumerable(Of IToolbarMenuItem)
    End Interface

    Public Interface IToolbarMenuItem
        Inherits IDisposable
        Function OnMenuClick(ByVal key As String) As Boolean
        Function AddToToolbar(ByVal tb As ToolBar) As Boolean
    End Interface
End Namespace
