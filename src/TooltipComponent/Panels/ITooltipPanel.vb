' Declares the contract a tooltip panel implements to fill its content from an untyped parameter
' object.
Namespace Panels
Public Interface ITooltipPanel
    Sub OnFillData(ByVal params As Object)
End Interface
End Namespace
