Imports System.Windows.Forms

Namespace Panels
''' <summary>
''' The base of the panels that place their controls at fixed locations (caption, text, rich text,
''' image); the table panels derive from BaseTablePanel instead.
''' </summary>
Public MustInherit Class BasePanel
  Inherits Panel
  Implements ITooltipPanel
  Protected Tooltip As Tooltip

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
