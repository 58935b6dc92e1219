' Auto-sizing table layout base for tooltip panels, which keep their owning tooltip and fill
' themselves from a parameter object.
Imports System.Windows.Forms

Namespace Panels
Public MustInherit Class BaseTablePanel
  Inherits TableLayoutPanel
  Implements ITooltipPanel
  Protected Tooltip As Tooltip

  ''' <summary>
  ''' Hidden so every instance is built with an owning tooltip.
  ''' </summary>
  Private Sub New()
  End Sub

  Public Sub New(ownerTooltip As Tooltip)
    Me.Tooltip = ownerTooltip
    AutoSize = True
    AutoSizeMode = AutoSizeMode.GrowAndShrink
  End Sub

  Public Sub AddControl(ctrl As Control)
    Controls.Add(ctrl)
  End Sub

  Public MustOverride Sub OnFillData(ByVal params As Object) Implements ITooltipPanel.OnFillData
End Class
End Namespace
