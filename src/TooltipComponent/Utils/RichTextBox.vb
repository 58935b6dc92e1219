' A read-only, borderless, auto-sizing rich text box that copies the tooltip's font and
' background. Setting Html stores the string, converts it to RTF through RtfConverter when it
' holds anything tag-like, and otherwise assigns it as plain Text. InsertLink writes the shown
' text plus a hidden target into RTF, then marks that range as a link by sending EM_SETCHARFORMAT
' with a CHARFORMAT2 structure. The mouse down, click and move overrides are empty, so the base
' handlers and their events do not run.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Namespace Utils
	Class RichTextBox
		Inherits System.Windows.Forms.RichTextBox

		Private m_Tooltip As Tooltip
		Private m_Html As String

#Region "Win32 funcions/structures"
		''' <summary>
		''' Mirrors the Win32 CHARFORMAT2 layout. Field order and types must match, because
		''' StructureToPtr copies the fields in sequence; szFaceName is marshalled as exactly 32
		''' characters.
		''' </summary>
		Private Structure CHARFORMAT2_STRUCT
			Public cbSize As UInt32
			Public dwMask As UInt32
			Public dwEffects As UInt32
			Public yHeight As Int32
			Public yOffset As Int32
			Public crTextColor As Int32
			Public bCharSet As Byte
			Public bPitchAndFamily As Byte
			' 32 size
			<MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)> _
			Public szFaceName As Char()
			Public wWeight As UInt16
			Public sSpacing As UInt16
			' 32 size
			Public crBackColor As Integer
			' lcid is DWORD
			Public lcid As Integer
			Public dwReserved As Integer
			Public sStyle As Int16
			Public wKerning As Int16
			Public bUnderlineType As Byte
			Public bAnimation As Byte
			Public bRevAuthor As Byte
			Public bReserved1 As Byte
		End Structure

		Private Const WM_USER As Integer = &H400
		''' <summary>
		''' Equals 0x400 + 68 = 0x444.
		''' </summary>
		Private Const EM_SETCHARFORMAT As Integer = WM_USER + 68

		' Constants for EM_SETCHARFORMAT wParam
		Private Const SCF_SELECTION As Integer = &H1

		' constants for CHARFORMAT.dwEffects
		Private Const CFE_LINK As UInteger = &H20
		''' <summary>
		''' CFM_LINK in dwMask selects the link attribute, and CFE_LINK in dwEffects turns it on.
		''' Sending the mask with effect 0 clears it.
		''' </summary>
		Private Const CFM_LINK As UInteger = &H20

		Private Declare Function SendMessage Lib "user32.dll" (hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
#End Region

#Region "RTF/HTML Converter"

		''' <summary>
		''' Anything with a "&lt;...&gt;" pair on one line counts as HTML. "&lt;b&gt;x" matches,
		''' while "a &lt; b" does not, since '.' does not cross a newline.
		''' </summary>
		Private Shared m_HtmlCheck As Regex = New Regex("<.*?>", RegexOptions.Compiled)
		Public Property Html As String
			Get
				Return m_Html
			End Get
			Set(value As String)
				m_Html = value
				' Nothing skips the converter and goes to the Text branch.
				If value IsNot Nothing AndAlso m_HtmlCheck.IsMatch(value) Then
					Dim conv As New RtfConverter(Me.Font)
					Me.Rtf = conv.FromHTML(value)
				Else
					Me.Text = value
				End If
			End Set
		End Property

#End Region

		''' <summary>
		''' Adds WS_EX_TRANSPARENT only when the OS version is above 5.0. For example, 6.1 gets the
		''' flag, while 5.0 is left unchanged.
		''' </summary>
		Protected Overrides ReadOnly Property CreateParams() As CreateParams
			Get
				Dim param As CreateParams = MyBase.CreateParams
				Const WS_EX_TRANSPARENT As Integer = &H20

				Dim ver As Version = System.Environment.OSVersion.Version
				If (ver.Major > 5) OrElse (ver.Major = 5 AndAlso ver.Minor > 0) Then
					param.ExStyle = param.ExStyle Or WS_EX_TRANSPARENT
				End If
				Return param
			End Get
		End Property

		''' <summary>
		''' Callers must supply a Tooltip. Its BackColor and Font are copied once here, so later
		''' changes to the tooltip are not followed.
		''' </summary>
		Private Sub New()
		End Sub
		Public Sub New(tt As Tooltip)
			m_Tooltip = tt

			Me.AutoSize = True
			Me.BorderStyle = Windows.Forms.BorderStyle.None
			Me.WordWrap = True
			Me.AcceptsTab = False
			Me.ReadOnly = True
			Me.Margin = New Padding(0)
			Me.BackColor = m_Tooltip.BackColor
			Me.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.None
			Me.HideSelection = True
			Me.Font = m_Tooltip.Font
		End Sub

		''' <summary>
		''' position must lie between 0 and Text.Length. For text "Help", hyperlink "h1" and
		''' position 0, the inserted run is "Help" plus hidden "#h1". The 4 + 2 + 1 = 7 characters
		''' become the link, and the caret ends at 7.
		''' </summary>
		Public Sub InsertLink(text As String, hyperlink As String, position As Integer)
			If position < 0 OrElse position > Me.Text.Length Then
				Throw New ArgumentOutOfRangeException("position")
			End If
			' nastavi kurzor na pozici
			Me.SelectionStart = position
			' \v starts hidden text and \v0 ends it, so only the link text shows.
			Me.SelectedRtf = "{\rtf1\ansi " & text & "\v #" & hyperlink & "\v0}"

			Me.[Select](position, text.Length + hyperlink.Length + 1)
			SetSelectionLink(True)
			Me.[Select](position + text.Length + hyperlink.Length + 1, 0)
		End Sub

		Private Sub SetSelectionLink(link As Boolean)
			' IIf returns Object, so CUInt converts the chosen flag back to UInteger.
			SetSelectionStyle(CFM_LINK, CUInt(IIf(link, CFE_LINK, 0)))
		End Sub

		Private Sub SetSelectionStyle(mask As UInteger, effect As UInteger)
			' Create a new CHARFORMAT2 structure.
			Dim cf As New CHARFORMAT2_STRUCT()
			' cbSize tells the control which CHARFORMAT structure size it is receiving.
			cf.cbSize = CType(Marshal.SizeOf(cf), System.UInt32)
			' Set the effects mask so only the link effect will be applied.
			cf.dwMask = mask
			' Set the effect so that the text is marked as a link.
			cf.dwEffects = effect

			' Create two pointers for wParam and lParam.
			Dim wpar As New IntPtr(SCF_SELECTION)
			' Unmanaged buffer holding the structure. SendMessage returns only after the control
			' has processed it, so the buffer can be freed straight afterwards.
			Dim lpar As IntPtr = Marshal.AllocCoTaskMem(Marshal.SizeOf(cf))
			Marshal.StructureToPtr(cf, lpar, False)
			' Send the EM_SETCHARFORMAT message to the RichTextBox.
			SendMessage(Me.Handle, EM_SETCHARFORMAT, wpar, lpar)
			' Free the CHARFORMAT2 object in memory.
			Marshal.FreeCoTaskMem(lpar)
		End Sub

		Protected Overrides Sub OnLinkClicked(e As System.Windows.Forms.LinkClickedEventArgs)
			MyBase.OnLinkClicked(e)
		End Sub

		Protected Overrides Sub OnMouseDown(e As System.Windows.Forms.MouseEventArgs)
		End Sub

		Protected Overrides Sub OnMouseClick(e As System.Windows.Forms.MouseEventArgs)
		End Sub

		Protected Overrides Sub OnMouseMove(e As System.Windows.Forms.MouseEventArgs)
		End Sub
	End Class
End Namespace
