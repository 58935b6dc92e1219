''' <summary>
''' Simple tooltip for showing texts.
''' </summary>
''' <remarks></remarks>
Public Class TextTooltip
	Inherits Tooltip

#Region "Public Properties"

	Public Icon As System.Drawing.Icon
#End Region

#Region "Constructor"
	Public Sub New()
		MyBase.New()
	End Sub
#End Region

#Region "Public Methods"
	''' <summary>
	''' Wraps the text in a single Text panel params entry and shows it through the base Show at
	''' Point.Empty.
	''' </summary>
	Public Overloads Sub Show(control As System.Windows.Forms.Control, text As String)
		Dim myParams As New List(Of Object)()
		myParams.Add(New TooltipComponent.Panels.Text.Params(text))
		MyBase.Show(control, myParams.ToArray(), System.Drawing.Point.Empty)
	End Sub

	''' <summary>
	''' Same single text panel as Show, but passed to the base TriggerShow.
	''' </summary>
	Public Overloads Sub TriggerShow(control As System.Windows.Forms.Control, text As String)
		Dim myParams As New List(Of Object)()
		myParams.Add(New TooltipComponent.Panels.Text.Params(text))
		MyBase.TriggerShow(control, myParams.ToArray(), System.Drawing.Point.Empty)
	End Sub

	' Set Tooltip for Control
	Public Overloads Sub SetTooltip(control As System.Windows.Forms.Control, text As String)
		' Registers a single text panel for the control through the base SetTooltip.
		Dim myParams As New List(Of Object)()
		myParams.Add(New TooltipComponent.Panels.Text.Params(text))
		MyBase.SetTooltip(control, myParams.ToArray())
	End Sub
#End Region

End Class
