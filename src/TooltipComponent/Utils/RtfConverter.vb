' Turns a small HTML subset into an RTF document in a given font. FromHTML escapes backslashes and
' braces first, then applies each shared regex substitution in the dictionary's enumeration order.
' It wraps the result with a header that names the font and gives its size in half-points.
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Utils
	Class RtfConverter
		Private m_Font As System.Drawing.Font


		Private Sub New()

		End Sub

		Public Sub New(font As System.Drawing.Font)
			m_Font = font
		End Sub

		Private Shared m_Substitutions As Dictionary(Of Regex, String)
		Shared Sub New()
			m_Substitutions = New Dictionary(Of Regex, String)()
			' Only CRLF becomes \line; a lone LF is left as is.
			m_Substitutions.Add(New Regex(vbCrLf, RegexOptions.Compiled), "\line ")
			AddSimpleSubstitution("b", "\b")
			AddSimpleSubstitution("i", "\i")
			AddSimpleSubstitution("u", "\ul")
			AddSimpleSubstitution("s", "\strike")

			' Strips any remaining tags. It is added last so that b, i, u and s have already been
			' converted when it runs.
			m_Substitutions.Add(New Regex("<[^>]*>", RegexOptions.Compiled), "")
		End Sub

		Private Shared Sub AddSimpleSubstitution(tag As String, rtfCode As String)
			' The opening pattern matches a tag with exactly this name, attributes
			' included.
			m_Substitutions.Add(New Regex("<" & tag & "\b[^>]*>", RegexOptions.IgnoreCase Or RegexOptions.Compiled), rtfCode & " ")
			' For example, "<b>Hi</b>" becomes "\b Hi\b0 ".
			m_Substitutions.Add(New Regex("</" & tag & ">", RegexOptions.IgnoreCase Or RegexOptions.Compiled), rtfCode & "0 ")
		End Sub

		Private ReadOnly Property Header() As String
			Get
				Dim sb As New StringBuilder("\rtf1\ansi\ansicpg1252\deff0\deflang1033")
				sb.AppendFormat("{{\fonttbl{{\f0\fnil\fcharset0 {0};}}}}", m_Font.Name)
				' RTF sizes are in half-points, so a 9-point font gives \fs18.
				sb.AppendFormat("\fs{0} ", CInt(m_Font.SizeInPoints * 2))
				Return sb.ToString()
			End Get
		End Property

		Public Function FromHTML(html As String) As String
			' Escaping runs before the substitutions, so the backslashes they insert are not
			' doubled.
			html = html.Replace("\", "\\").Replace("{", "\{").Replace("}", "\}")
			For Each pair As KeyValuePair(Of Regex, String) In m_Substitutions
				html = pair.Key.Replace(html, pair.Value)
			Next

			Return String.Format("{{{0}{1} \v Embeded\v0}}", Header, html)
		End Function

	End Class


End Namespace
