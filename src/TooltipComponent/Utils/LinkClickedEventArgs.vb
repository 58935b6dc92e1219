' Extends the WinForms link-click arguments with a Hide flag that defaults to True. The last
' constructor copies the link and button from existing arguments.
Namespace Utils
	Public Class LinkClickedEventArgs
		Inherits LinkLabelLinkClickedEventArgs

		Public Hide As Boolean = True

		Public Sub New(link As LinkLabel.Link)
			MyBase.New(link)
		End Sub

		Public Sub New(link As LinkLabel.Link, button As System.Windows.Forms.MouseButtons)
			MyBase.New(link, button)
		End Sub

		Public Sub New(e As LinkLabelLinkClickedEventArgs)
			MyBase.New(e.Link, e.Button)
		End Sub

	End Class
End Namespace
