' A WindowsForm that shows and takes mouse clicks without becoming the active window, by clearing
' Activation, returning True from ShowWithoutActivation and refusing mouse activation.
#Region "  Imports"

Imports OblaTec.BW2Browser.Forms

#End Region

Namespace Forms
	''' --------------------------------------------------------------------------------
	''' <summary>
	''' BW2Browser Window Form
	''' </summary>
	''' --------------------------------------------------------------------------------
	Public Class InactiveWindowsForm
		Inherits WindowsForm

#Region "  Constants"

#End Region

#Region "  Private Members"
#End Region

#Region "  Constructor"

		Public Sub New()
			MyBase.New
			Me.Activation = False
		End Sub

#End Region

#Region "  Protected Methods"

		''' <summary>
		''' Returning True makes Show display the form without activating it.
		''' </summary>
		Protected Overrides ReadOnly Property ShowWithoutActivation() As Boolean
			Get
				Return True
			End Get
		End Property

		Protected Overrides Sub WndProc(ByRef m As Message)
			Select Case m.Msg
				Case NativeMethods.WM_MOUSEACTIVATE
					' Replying MA_NOACTIVATE lets the click reach the form while the active window
					' keeps activation; every other message goes to the base handler.
					m.Result = New System.IntPtr(NativeMethods.MA_NOACTIVATE)
				Case Else
					MyBase.WndProc(m)
			End Select
		End Sub

#End Region

#Region "  Public Methods"

#End Region

	End Class
End Namespace
