' Converts text in several formats (RTF, a custom formatted-text format, tagged markup, plain
' text) into HTML, and encodes characters as HTML entities using a shared lookup table that
' InitHTMLEntities fills once. The table lives in shared fields: specChars1 and html1 grow in
' parallel as entries are added, and UpdateHTMLEntities copies the characters into specChars2 and
' specChars, which the lookup methods search. The encoding and tag-rewriting methods call
' InitHTMLEntities and then UpdateHTMLEntities before their work. They use IndexOfTagOrComment to
' step through text and tags separately, so they can encode or rewrite only one of the two. Images
' can travel inside a document as trailing blocks that start with BW2InlineImage: AddEmbeddedFile
' writes them, ExtractEmbeddedImages and SplitDocument take them out, and DocumentToFiles writes a
' document and its images to a new folder.
Imports System.Text
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Web
Imports OblaTec.BW2Global
Imports OblaTec.BW2Global.FileTools

Namespace Tools
	''' <summary>
	''' Every member is Shared, so the entity table is process-wide and an AddHTMLEntity call
	''' affects all later encoding.
	''' </summary>
	Public Class HtmlHelper

		''' <summary>
		''' Starts with "&lt;!--", so a block parses as an HTML comment. It is followed by a quoted
		''' name, whitespace and the encoded image data, and it ends at the next "--&gt;".
		''' </summary>
		Public Const BW2InlineImage As String = "<!------BW2HTMLInlineImage: "

#Region "Scope statements"
		''' <summary>
		''' Array form of the published characters; index i matches html1(i) because both come from
		''' the same append order.
		''' </summary>
		Private Shared specChars() As Char = {}
		Private Shared specChars2 As String = ""
		''' <summary>
		''' Holds the characters in the order AddHTMLEntity appends them; UpdateHTMLEntities copies
		''' it into specChars2 and specChars.
		''' </summary>
		Private Shared specChars1 As New System.Text.StringBuilder
		Private Shared html1 As New System.Collections.ArrayList
		Private Shared m_invalidated As Boolean = True
		''' <summary>
		''' Makes InitHTMLEntities fill the table only once; UpdateHTMLEntities does nothing until
		''' this is True.
		''' </summary>
		Private Shared m_initialized As Boolean = False
#End Region

		''' <summary>
		''' The order of the tests matters. RTF is detected first and returned at once, then the
		''' custom format is converted, then the result counts as HTML if any marker substring is
		''' found, and otherwise it is escaped as plain text. Every test reads lc, the lowercased
		''' copy, so the checks ignore case while s keeps its original case.
		''' </summary>
		Public Shared Function MakeHTML(ByVal s As String) As String
			Dim lc As String = s.ToLower(CultureInfo.InvariantCulture)
			If lc.StartsWith("{\rtf") Then
				'convert from RTF
				s = "<html><body><tt>" + TextConverter.RTFToHTML(s) + "</tt></body></html>"
				' Returns before the <pre> replacement at the end, so RTF output is never
				' rewritten.
				Return s
			End If
			If FormattedTextConverter.IsBw2Html(s) Then
				s = FormattedTextConverter.GetHtml(s, "")
				' lc must be refreshed here because the following tests read lc, not s.
				lc = s.ToLower(CultureInfo.InvariantCulture)
			End If

			'is the text already HTML ?
			If lc.StartsWith("<html") _
				OrElse lc.StartsWith("<!doctype") _
				OrElse lc.IndexOf("<br>") >= 0 _
				OrElse lc.IndexOf("<br/>") >= 0 _
				OrElse lc.IndexOf("</body>") >= 0 _
				OrElse lc.IndexOf("</font>") >= 0 _
				OrElse lc.IndexOf("</table>") >= 0 _
				OrElse lc.IndexOf("<?color") >= 0 _
				OrElse lc.IndexOf("<?font") >= 0 Then
				' yes
				Dim I As Integer = lc.IndexOf("<html")
				If I >= 0 Then
					' Text before "<html" is dropped from both copies, which keeps the indices of
					' lc and s aligned.
					lc = lc.Substring(I)
					s = s.Substring(I)
				End If

				' Maps <?name> pseudo-tags to ordinary HTML; for example "<?color><?param
				' red>x<?/color>" becomes "<font color="red">x</font>". Only the font-family regex
				' ignores case; the color regex and the Replace calls are case-sensitive.
				If lc.IndexOf("<?color") >= 0 OrElse lc.IndexOf("<?font") >= 0 Then
					Dim fontFamilyRegex = New Regex("<\?fontfamily><\?param ([^>]*)>", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
					s = fontFamilyRegex.Replace(s, "<font face=""" + "$1" + """>")
					s = Replace(s, "<?/fontfamily>", "</font>")
					s = Regex.Replace(s, "<\?color><\?param ([^>]*)>", "<font color=""" + "$1" + """>")
					s = Replace(s, "<?/color>", "</font>")
					s = Replace(s, "<?blockquote>", "<blockquote>")
					s = Replace(s, "<?/blockquote>", "</blockquote>")
					s = Replace(s, "<?bigger>", "<big>")
					s = Replace(s, "<?/bigger>", "</big>")
					s = Replace(s, "<?smaller>", "<font size=""-1"">")
					s = Replace(s, "<?/smaller>", "</font>")
					s = Replace(s, "<?x-tad-smaller>", "<font size=""-1"">")
					s = Replace(s, "<?/x-tad-smaller>", "</font>")
					s = Replace(s, "<?b>", "<b>")
					s = Replace(s, "<?/b>", "</b>")
					s = Replace(s, "<?italic>", "<i>")
					s = Replace(s, "<?/italic>", "</i>")
					s = Replace(s, "<?strong>", "<b>")
					s = Replace(s, "<?/strong>", "</b>")
					' Runs after the mapping, so adjacent blockquotes become one.
					s = Replace(s, "</blockquote><blockquote>", "")
					s = "<html><body><tt>" + s + "</tt></body></html>"
				Else

					' Both tests read lc from before wrapping, so body is added first and the
					' result nests as <html><body>…</body></html>.
					If lc.IndexOf("<body") < 0 Then s = "<body>" + s + "</body>"
					If lc.IndexOf("<html") < 0 Then s = "<html>" + s + "</html>"
				End If
			Else
				' no, plain text
				s = HttpUtility.HtmlEncode(s)
				s = Replace(s, Chr(13) + Chr(10), "<br>")
				s = Replace(s, Chr(10), "<br>")
				s = Replace(s, Chr(13), "<br>")
				s = "<html><body><tt>" + s + "</tt></body></html>"
			End If

			' wise replace to lowlevel tag <tt> (preformatted text)
			s = Replace(s, "<pre>", "<tt>", Compare:=vbTextCompare)
			s = Replace(s, "</pre>", "</tt>", Compare:=vbTextCompare)

			Return s
		End Function

		''' <summary>
		''' If ch is already published in specChars, its entity in html1 is overwritten at the same
		''' index; otherwise ch and its entity are appended to the parallel lists. specChars changes
		''' only on UpdateHTMLEntities, so a character added twice before an update gets two
		''' entries, and lookups with IndexOf find the first.
		''' </summary>
		Public Shared Sub AddHTMLEntity(ByVal ch As Char, ByVal html As String)
			If Array.IndexOf(specChars, ch) >= 0 Then
				html1(Array.IndexOf(specChars, ch)) = html
			Else
				specChars1.Append(ch)
				html1.Add(html)
			End If
			m_invalidated = True
		End Sub

		''' <summary>
		''' m_initialized is set before the adds, so the UpdateHTMLEntities call at the end is not
		''' skipped. Because specChars is still empty while the table is filled, every entry here is
		''' appended.
		''' </summary>
		Private Shared Sub InitHTMLEntities()
			If m_initialized = True Then Exit Sub
			m_initialized = True

			' HTML (iso-8859-1) (de)
			AddHTMLEntity("ä"c, "&auml;")
			AddHTMLEntity("ö"c, "&ouml;")
			AddHTMLEntity("ü"c, "&uuml;")
			AddHTMLEntity("Ä"c, "&Auml;")
			AddHTMLEntity("Ö"c, "&Ouml;")
			AddHTMLEntity("Ü"c, "&Uuml;")

			' HTML special characters
			AddHTMLEntity("€"c, "&euro;")
			AddHTMLEntity("¢"c, "&cent;")
			AddHTMLEntity("£"c, "&pound;")
			AddHTMLEntity("¥"c, "&yen;")
			AddHTMLEntity("§"c, "&sect;")
			AddHTMLEntity("©"c, "&copy;")
			AddHTMLEntity("ª"c, "&ordf;")
			AddHTMLEntity("º"c, "&ordm;")
			AddHTMLEntity("«"c, "&laquo;")
			AddHTMLEntity("»"c, "&raquo;")
			AddHTMLEntity("¬"c, "&not;")
			AddHTMLEntity("®"c, "&reg;")
			AddHTMLEntity("™"c, "&trade;")
			AddHTMLEntity("°"c, "&deg;")
			AddHTMLEntity("±"c, "&plusmn;")
			AddHTMLEntity("²"c, "&sup2;")
			AddHTMLEntity("³"c, "&sup3;")
			AddHTMLEntity("µ"c, "&micro;")
			AddHTMLEntity("¶"c, "&para;")
			AddHTMLEntity("·"c, "&middot;")
			AddHTMLEntity("¹"c, "&sup1;")
			AddHTMLEntity("¼"c, "&frac14;")
			AddHTMLEntity("½"c, "&frac12;")
			AddHTMLEntity("¾"c, "&frac34;")
			AddHTMLEntity("¿"c, "&iquest;")
			AddHTMLEntity("×"c, "&times;")
			AddHTMLEntity("÷"c, "&divide;")
			AddHTMLEntity("´"c, "&acute;")
			AddHTMLEntity("¸"c, "&cedil;")
			AddHTMLEntity("¨"c, "&uml;")
			AddHTMLEntity("¯"c, "&macr;")
			AddHTMLEntity(ChrW(&HAD), "&shy;")
			AddHTMLEntity("¦"c, "&brvbar;")
			AddHTMLEntity("¤"c, "&curren;")
			AddHTMLEntity("¡"c, "&iexcl;")
			AddHTMLEntity("‰"c, "&permil;")
			AddHTMLEntity("À"c, "&Agrave;")
			AddHTMLEntity("Á"c, "&Aacute;")
			AddHTMLEntity("Â"c, "&Acirc;")
			AddHTMLEntity("Ã"c, "&Atilde;")
			AddHTMLEntity("Å"c, "&Aring;")
			AddHTMLEntity("Æ"c, "&AElig;")
			AddHTMLEntity("Ç"c, "&Ccedil;")
			AddHTMLEntity("È"c, "&Egrave;")
			AddHTMLEntity("É"c, "&Eacute;")
			AddHTMLEntity("Ê"c, "&Ecirc;")
			AddHTMLEntity("Ë"c, "&Euml;")
			AddHTMLEntity("Ì"c, "&Igrave;")
			AddHTMLEntity("Í"c, "&Iacute;")
			AddHTMLEntity("Î"c, "&Icirc;")
			AddHTMLEntity("Ï"c, "&Iuml;")
			AddHTMLEntity("Ð"c, "&ETH;")
			AddHTMLEntity("Ñ"c, "&Ntilde;")
			AddHTMLEntity("Ò"c, "&Ograve;")
			AddHTMLEntity("Ó"c, "&Oacute;")
			AddHTMLEntity("Ô"c, "&Ocirc;")
			AddHTMLEntity("Õ"c, "&Otilde;")
			AddHTMLEntity("Ø"c, "&Oslash;")
			AddHTMLEntity("Ù"c, "&Ugrave;")
			AddHTMLEntity("Ú"c, "&Uacute;")
			AddHTMLEntity("Û"c, "&Ucirc;")
			AddHTMLEntity("Ý"c, "&Yacute;")
			AddHTMLEntity("Þ"c, "&THORN;")
			AddHTMLEntity("ß"c, "&szlig;")
			AddHTMLEntity("à"c, "&agrave;")
			AddHTMLEntity("á"c, "&aacute;")
			AddHTMLEntity("â"c, "&acirc;")
			AddHTMLEntity("ã"c, "&atilde;")
			AddHTMLEntity("å"c, "&aring;")
			AddHTMLEntity("æ"c, "&aelig;")
			AddHTMLEntity("ç"c, "&ccedil;")
			AddHTMLEntity("è"c, "&egrave;")
			AddHTMLEntity("é"c, "&eacute;")
			AddHTMLEntity("ê"c, "&ecirc;")
			AddHTMLEntity("ë"c, "&euml;")
			AddHTMLEntity("ì"c, "&igrave;")
			AddHTMLEntity("í"c, "&iacute;")
			AddHTMLEntity("î"c, "&icirc;")
			AddHTMLEntity("ï"c, "&iuml;")
			AddHTMLEntity("ð"c, "&eth;")
			AddHTMLEntity("ñ"c, "&ntilde;")
			AddHTMLEntity("ò"c, "&ograve;")
			AddHTMLEntity("ó"c, "&oacute;")
			AddHTMLEntity("ô"c, "&ocirc;")
			AddHTMLEntity("õ"c, "&otilde;")
			AddHTMLEntity("ø"c, "&oslash;")
			AddHTMLEntity("ù"c, "&ugrave;")
			AddHTMLEntity("ú"c, "&uacute;")
			AddHTMLEntity("û"c, "&ucirc;")
			AddHTMLEntity("ý"c, "&yacute;")
			AddHTMLEntity("þ"c, "&thorn;")
			AddHTMLEntity("ÿ"c, "&yuml;")
			AddHTMLEntity("Ÿ"c, "&Yuml;")
			AddHTMLEntity("Œ"c, "&OElig;")
			AddHTMLEntity("œ"c, "&oelig;")
			AddHTMLEntity("Š"c, "&Scaron;")
			AddHTMLEntity("š"c, "&scaron;")
			AddHTMLEntity("ƒ"c, "&fnof;")
			AddHTMLEntity("•"c, "&bull;")
			AddHTMLEntity("…"c, "&hellip;")
			' Characters at or above 256 can also have entries; these two map to decimal
			' references instead of named ones.
			AddHTMLEntity("Ω"c, "&#8486;")
			AddHTMLEntity("№"c, "&#8470;")

			UpdateHTMLEntities()
		End Sub

		''' <summary>
		''' Until InitHTMLEntities has run, this returns at once and lookups see an empty table.
		''' </summary>
		Private Shared Sub UpdateHTMLEntities()
			If m_initialized = False Then Exit Sub
			m_invalidated = False
			specChars2 = specChars1.ToString()
			specChars = specChars2.ToCharArray()
		End Sub

		''' <summary>
		''' Looks ch up in the table as last published and does not call InitHTMLEntities itself;
		''' for example "é" gives "&amp;eacute;" once the table is filled.
		''' </summary>
		Public Shared Function GetHTMLEntity(ByVal ch As Char) As String
			Dim i As Integer = specChars2.IndexOf(ch)
			If i < 0 Then
				' Characters below 256 that are not in the table, including <, > and &, are
				' returned unchanged. Others become a decimal reference, so ChrW(8212) gives
				' "&#8212;". Each UTF-16 unit is encoded alone, so a surrogate pair becomes two
				' references.
				If ch < ChrW(256) Then
					Return ch
				Else
					Return "&#" + AscW(ch).ToString() + ";"
				End If
			End If
			Return html1.Item(i)
		End Function

		''' <summary>
		''' Same mapping as GetHTMLEntity, but it appends to sb instead of building a string for
		''' each character; AscW is appended as an Integer, so "—" writes "&amp;#8212;".
		''' </summary>
		Public Shared Sub AppendHTMLEntity(ByVal ch As Char, ByVal sb As StringBuilder)
			Dim i As Integer = specChars2.IndexOf(ch)
			If i < 0 Then
				If ch < ChrW(256) Then
					sb.Append(ch)
				Else
					sb.Append("&#") : sb.Append(AscW(ch)) : sb.Append(";"c)
				End If
			Else
				sb.Append(html1.Item(i))
			End If
		End Sub

		''' <summary>
		''' The three markup characters are escaped before the table lookup. They are below 256 and
		''' would otherwise pass through unchanged, so the result can be placed in HTML as literal
		''' text.
		''' </summary>
		Public Shared Sub AppendHTMLEntityAndTags(ByVal ch As Char, ByVal sb As StringBuilder)
			If ch = "<" Then
				sb.Append("&lt;")
				Exit Sub
			ElseIf ch = ">" Then
				sb.Append("&gt;")
				Exit Sub
			ElseIf ch = "&" Then
				sb.Append("&amp;")
				Exit Sub
			End If

			Dim i As Integer = specChars2.IndexOf(ch)
			If i < 0 Then
				If ch < ChrW(256) Then
					sb.Append(ch)
				Else
					sb.Append("&#") : sb.Append(AscW(ch)) : sb.Append(";"c)
				End If
			Else
				sb.Append(html1.Item(i))
			End If
		End Sub

		''' <summary>
		''' Encodes the characters from ix up to ix + length - 1; ix + length must not exceed
		''' s.Length, or Chars throws.
		''' </summary>
		Public Shared Sub EncodeTextStrip(ByVal s As String, ByVal ix As Integer, ByVal length As Integer, ByVal sb As StringBuilder)
			Dim i2 As Integer = ix + length
			For i As Integer = ix To i2 - 1
				AppendHTMLEntity(s.Chars(i), sb)
			Next
		End Sub

		Public Shared Sub EncodeHTMLStrip(ByVal s As String, ByVal ix As Integer, ByVal length As Integer, ByVal sb As StringBuilder)
			Dim i2 As Integer = ix + length
			For i As Integer = ix To i2 - 1
				AppendHTMLEntityAndTags(s.Chars(i), sb)
			Next
		End Sub

		''' <summary>
		''' Encodes only the text between tags and copies tags and comments unchanged, so existing
		''' markup stays while characters such as "ä" become entities. Each pass encodes the gap
		''' before the next tag, then copies the tag itself.
		''' </summary>
		Public Shared Function EncodeToHTMLEntities(ByVal s As String) As String
			If s = "" Then Return ""

			InitHTMLEntities()
			' Republishes the table on every call, so entries added through AddHTMLEntity since
			' the last call take effect.
			UpdateHTMLEntities()
			Dim tagStartRx As Integer = 0
			Dim encStart As Integer = 0
			Dim tagStart As Integer = IndexOfTagOrComment(s, 0, tagStartRx)

			Dim sb As New StringBuilder(s.Length + 100)
			While encStart < s.Length
				If encStart < tagStart Then
					' Equal indices mean no further tag exists, so the rest is encoded and the
					' loop ends. For example, "a<b>ä" gives "a<b>&auml;".
					If tagStartRx = tagStart Then
						EncodeTextStrip(s, encStart, s.Length - encStart, sb)
						Exit While
					End If
					EncodeTextStrip(s, encStart, tagStart - encStart, sb)
				End If
				' Copies the tag or comment unchanged. An unclosed "<" never gets here: for "a<b"
				' both indices are s.Length, so the branch above encodes all three characters and
				' "<" passes through as is.
				sb.Append(s, tagStart, tagStartRx - tagStart)
				encStart = tagStartRx
				tagStart = IndexOfTagOrComment(s, encStart, tagStartRx)
			End While
			Return sb.ToString()
		End Function

		Public Shared Function EncodeHTML(ByVal s As String) As String
			If s = "" Then Return ""

			InitHTMLEntities()
			UpdateHTMLEntities()
			Dim sb As New StringBuilder(s.Length * 2)
			EncodeHTMLStrip(s, 0, s.Length, sb)
			Return sb.ToString()
		End Function

		' returns the index of the tag or comment, 
		' or s.Length if no tag exitst
		' index after tag returned by outRx
		Private Shared Function IndexOfTagOrComment(ByVal s As String, ByVal ix As Integer, ByRef outRx As Integer) As Integer
			' A comment is recognised only when "<!--" starts more than four characters before the
			' end, which also keeps Substring in range. For "x<!-- y -->z" from 0 it returns 1 and
			' sets outRx to 11. An unclosed tag or comment returns s.Length in both results, so
			' callers treat the rest as text.
			Dim tagStart As Integer = s.IndexOf("<", ix)
			If tagStart >= 0 Then
				If tagStart < s.Length - 4 AndAlso s.Substring(tagStart + 1, 3) = "!--" Then
					' skip comment
					outRx = s.IndexOf("-->", tagStart + 4)
					If outRx < 0 Then
						tagStart = s.Length
						outRx = tagStart
					Else
						outRx += 3
					End If
				Else
					outRx = s.IndexOf(">", tagStart + 1)
					If outRx < 0 Then
						tagStart = s.Length
						outRx = tagStart
					Else
						outRx += 1
					End If
				End If
			Else
				tagStart = s.Length
				outRx = tagStart
			End If
			IndexOfTagOrComment = tagStart
		End Function

		Public Shared Function ReplaceInTags(ByVal html As String, ByVal searchtext As String, ByVal replacetext As String) As String
			Dim s As String = html
			If s = "" Then Return ""

			InitHTMLEntities()
			UpdateHTMLEntities()
			Dim tagStartRx As Integer = 0
			Dim encStart As Integer = 0
			Dim tagStart As Integer = IndexOfTagOrComment(s, 0, tagStartRx)

			Dim sb As New StringBuilder(s.Length + 100)
			While encStart < s.Length
				If encStart < tagStart Then
					sb.Append(s, encStart, tagStart - encStart)
				End If
				' When there is no tag at all, the first pass copies the whole text and this test
				' is False.
				If tagStartRx > tagStart Then
					sb.Append(Replace(s.Substring(tagStart, tagStartRx - tagStart), searchtext, replacetext))
				End If
				encStart = tagStartRx
				tagStart = IndexOfTagOrComment(s, encStart, tagStartRx)
				' After the last tag, or at an unclosed one, the remainder is copied unchanged and
				' the loop ends.
				If tagStartRx = tagStart Then
					sb.Append(s, encStart, s.Length - encStart)
					Exit While
				End If
			End While
			Return sb.ToString()
		End Function

		''' <summary>
		''' Takes pattern triples. For each tag or comment, if the first pattern matches, every
		''' match of the second is replaced by the third. Triples run in order, each on the previous
		''' result, using IgnoreCase and Multiline. For example "^&lt;img", "\swidth=\d+" and ""
		''' turn "&lt;img width=10 src=a&gt;" into "&lt;img src=a&gt;" and leave other tags alone.
		''' </summary>
		Public Shared Function ReplaceRegExInTags(ByVal html As String, ByVal ParamArray MatchPatternSearchPatternReplacePattern() As String) As String
			Dim s As String = html
			If s = "" Then Return ""
			' Throws before any work unless the count is a multiple of three. Zero patterns are
			' allowed; tags are then copied with only their line breaks changed.
			If MatchPatternSearchPatternReplacePattern.Length Mod 3 <> 0 Then
				Throw New ArgumentException("Wrong argument count", "MatchPatternSearchPatternReplacePattern")
			End If

			InitHTMLEntities()
			UpdateHTMLEntities()
			Dim tagStartRx As Integer = 0
			Dim encStart As Integer = 0
			Dim tagStart As Integer = IndexOfTagOrComment(s, 0, tagStartRx)

			Dim sb As New StringBuilder(s.Length + 100)
			While encStart < s.Length
				If encStart < tagStart Then
					sb.Append(s, encStart, tagStart - encStart)
				End If
				If tagStartRx > tagStart Then
					' Line breaks in a tag become spaces so the patterns see each tag as one line;
					' CRLF goes first so each pair gives a single space.
					Dim r As String = Replace(s.Substring(tagStart, tagStartRx - tagStart), ControlChars.CrLf, " ")
					r = Replace(r, ControlChars.Lf, " ")
					r = Replace(r, ControlChars.Cr, " ")
					For i As Integer = 0 To MatchPatternSearchPatternReplacePattern.GetUpperBound(0) Step 3
						If Regex.IsMatch(r, MatchPatternSearchPatternReplacePattern(i), RegexOptions.IgnoreCase Or RegexOptions.Multiline) Then
							r = Regex.Replace(r, MatchPatternSearchPatternReplacePattern(i + 1), MatchPatternSearchPatternReplacePattern(i + 2), RegexOptions.IgnoreCase Or RegexOptions.Multiline)
						End If
					Next
					sb.Append(r)
				End If
				encStart = tagStartRx
				tagStart = IndexOfTagOrComment(s, encStart, tagStartRx)
				If tagStartRx = tagStart Then
					sb.Append(s, encStart, s.Length - encStart)
					Exit While
				End If
			End While
			Return sb.ToString()
		End Function

		Public Shared Function ExtractTextFromHTML(ByVal s As String) As String
			Return TextConverter.ExtractTextFromHTML(s)
		End Function

		Public Shared Function ExtractTextFromHTMLBody(ByVal s As String) As String
			Return TextConverter.ExtractTextFromHTMLBody(s)
		End Function

		' returns html up to the first inline image code (cut any appendices from html)
		Public Shared Function GetHTML(ByVal doc As String) As String
			' A split limit of 2 keeps only the text before the first marker; with no marker, the
			' whole string is returned.
			doc = Split(doc, BW2InlineImage, 2)(0)
			Return doc
		End Function

		' parse text for special inline image code, whech was used to embed local images.
		' retuns text with all special inline image codes stripped.
		' the decoded images will be placed into images
		Public Shared Function ExtractEmbeddedImages(ByVal doc As String, ByVal images As Dictionary(Of String, Byte())) As String
			' Each part after the split holds one block: a quoted name, whitespace, the data,
			' "-->", then any HTML that follows, which is appended back to doc. A part that does
			' not start with a quote, or has no closing quote, is dropped entirely. A part with no
			' "-->" ends the loop and drops itself and every later part. When names repeat, the
			' first image is kept.
			If String.IsNullOrEmpty(doc) Then Return doc

			If doc.IndexOf(BW2InlineImage) >= 0 Then
				Dim parts As String() = Split(doc, BW2InlineImage)
				doc = parts(0)
				For i As Integer = 1 To parts.GetUpperBound(0)
					Dim part As String = parts(i)
					If part.StartsWith(ControlChars.Quote) Then
						Dim ix As Integer = part.IndexOf(ControlChars.Quote, 1)
						If ix >= 0 Then
							' extract uri tag to ix
							part = part.Substring(1, ix - 1)
							' skip terminating quote till start of image data
							ix += 1
							While Char.IsWhiteSpace(parts(i), ix)
								ix += 1
							End While
							' find end of image data, i.e, the comment terminator
							Dim p1 As Integer = parts(i).IndexOf("-->")
							If p1 >= 0 Then
								' append the tail of the html text to document
								doc += parts(i).Substring(p1 + 3)
								' extract the image data
								parts(i) = parts(i).Substring(ix, p1 - ix)
								' The name without its quotes becomes the dictionary key; the text
								' between the whitespace and "-->" is decoded by
								' TextConverter.TextToByteArray.
								Dim img As Byte() = TextConverter.TextToByteArray(parts(i))
								If Not images.ContainsKey(part) Then
									images.Add(part, img)
								End If
							Else
								Exit For
							End If
						End If
					End If
				Next
			End If
			Return doc
		End Function

		' replace the inline image base path
		Public Shared Function PatchEmbeddedImageBasePath(ByVal doc As String, ByVal imagePath As String) As String
			If doc.IndexOf("<base", StringComparison.InvariantCultureIgnoreCase) >= 0 AndAlso Not String.IsNullOrEmpty(imagePath) Then
				Dim srcRegex As New Regex("src\s*=\s*([""'])Temp_files[\\/]")
				doc = srcRegex.Replace(doc, "src=$1file:///" + imagePath + Path.DirectorySeparatorChar)
			End If
			Return doc
		End Function

		' convert a HTML-Document (with possibly embedded images) to a physical file
		' without embedded images
		Public Overloads Shared Function DocumentToFiles(ByVal doc As String, ByVal BasePath As String, Optional ByVal ReplaceHTTP As Boolean = False,
														 Optional pictures As Dictionary(Of String, Byte()) = Nothing) As String
			' Works in a new folder named by a fresh GUID under BasePath, with a Temp_files
			' subfolder passed to AssertPathExists before any write. Embedded images are written
			' there first, then the extra pictures, so a picture with the same name overwrites the
			' image (both use FileMode.Create). The remaining HTML is written last as Temp.html,
			' and its path is returned. A null doc is treated as empty, so the HTML file is still
			' written.
			If doc Is Nothing Then doc = ""
			Dim WorkPath As String = BasePath
			Dim id As Guid = Guid.NewGuid()
			Dim FilePath As String = Path.Combine(WorkPath, id.ToString())
			Dim ImagePath As String = Path.Combine(FilePath, "Temp_files")
			AssertPathExists(ImagePath, False)

			Dim Images As New Dictionary(Of String, Byte())
			doc = ExtractEmbeddedImages(doc, Images)

			For Each img As KeyValuePair(Of String, Byte()) In Images
				Dim imgPath As String = Path.Combine(ImagePath, img.Key)
				' Skips names such as "..\x" that would resolve outside the image folder; rooted
				' names are skipped too, since Path.Combine returns a rooted second argument as it
				' is.
				If Not IsInsideFolder(ImagePath, imgPath) Then Continue For
				Using fs As New FileStream(imgPath, FileMode.Create, FileAccess.Write)
					fs.Write(img.Value, 0, img.Value.Length)
					fs.Close()
				End Using
			Next

			If pictures IsNot Nothing Then
				For Each image As KeyValuePair(Of String, Byte()) In pictures
					Dim picturePath As String = Path.Combine(ImagePath, image.Key)
					If Not IsInsideFolder(ImagePath, picturePath) Then Continue For
					Using fs As New FileStream(picturePath, FileMode.Create, FileAccess.Write)
						fs.Write(image.Value, 0, image.Value.Length)
						fs.Close()
					End Using
				Next
			End If

			If ReplaceHTTP Then
				' This runs after the images are taken out, so it changes only tags in the
				' remaining HTML; link text between tags is left alone.
				doc = ReplaceInTags(doc, "http://", "/*$-?h_t_t_p_///")
			End If

			Dim FileName As String = FilePath + "\Temp.html"
			Using fs As New FileStream(FileName, FileMode.Create, FileAccess.Write, FileShare.None)
				Dim b As Byte() = Encoding.UTF8.GetBytes(doc)
				' The BOM is written separately because Encoding.GetBytes never emits a preamble.
				fs.Write(Encoding.UTF8.GetPreamble(), 0, Encoding.UTF8.GetPreamble().Length)
				fs.Write(b, 0, b.Length)
				fs.Close()
			End Using

			Return FileName
		End Function

		Private Shared Function IsInsideFolder(ByVal folder As String, ByVal filePath As String) As Boolean
			' A trailing separator is added to the root, so a sibling such as "Temp_files2\a" does
			' not count as inside "Temp_files". The comparison ignores case.
			Dim root As String = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar
			Dim full As String = Path.GetFullPath(filePath)
			Return full.StartsWith(root, StringComparison.OrdinalIgnoreCase)
		End Function

		Public Shared Function SplitDocument(ByVal doc As String, ByRef imgSB As StringBuilder) As String
			' Moves each well-formed image block, from marker through "-->", into imgSB and
			' returns the HTML without those blocks. imgSB is created only when it is Nothing and
			' otherwise appended to, so blocks can collect over several calls. Without a marker,
			' doc is returned and imgSB is left untouched.
			Dim iix As Integer = doc.IndexOf(BW2InlineImage)
			If iix < 0 Then Return doc
			Dim sb As New StringBuilder(iix)
			If imgSB Is Nothing Then imgSB = New StringBuilder(doc.Length - iix)
			Dim prefl As Integer = BW2InlineImage.Length
			Dim trx As Integer = 0
			While iix >= 0
				sb.Append(doc, trx, iix - trx)
				' trx points at the marker before validation, so an early exit keeps this
				' malformed block and everything after it in the returned text.
				trx = iix
				If doc.Chars(iix + prefl) <> ControlChars.Quote Then Exit While
				Dim ix As Integer = doc.IndexOf(ControlChars.Quote, iix + prefl + 1)
				If ix < 0 Then
					Exit While
				End If
				Dim uri As String = doc.Substring(iix + prefl + 1, ix - (iix + prefl + 1))
				' skip terminating quote till start of image data
				ix += 1
				While Char.IsWhiteSpace(doc, ix)
					ix += 1
				End While
				Dim i2 As Integer = doc.IndexOf("-->", ix)
				If i2 < 0 Then
					Exit While
				End If
				' i2 now points past "-->", so the copied block includes the terminator and the
				' next search starts after it.
				i2 += 3
				imgSB.Append(doc, iix, i2 - iix)
				trx = i2
				iix = doc.IndexOf(BW2InlineImage, trx)
			End While
			sb.Append(doc, trx, doc.Length - trx)
			Return sb.ToString()
		End Function

		Public Shared Sub CleanupFiles(ByVal filename As String)
			' Given the path DocumentToFiles returns, this deletes the GUID folder recursively, so
			' Temp.html and Temp_files go together. Nothing happens if the file no longer exists.
			Dim fi As New FileInfo(filename)
			If fi.Exists Then
				fi.Directory.Delete(True)
			End If
		End Sub

		Public Shared Function AddEmbeddedFile(ByVal body As String, ByVal filename As String, ByVal name As String) As String
			' Appends one block in the layout that ExtractEmbeddedImages and SplitDocument read
			' back: the marker, the name in quotes, CRLF, the text from
			' TextConverter.ByteArrayToText, then "-->". The capacity allows for two characters
			' per byte; StringBuilder grows if more are needed.
			Dim fi As New FileInfo(filename)

			'Try putting the object directly into the body of the doc
			Dim imageBytes As Byte() = BusinessObjects.FileManager.GetFileBytes(filename)

			Dim sb As New StringBuilder(body.Length + 300 + imageBytes.Length * 2)
			sb.Append(body)
			sb.Append(BW2InlineImage)
			sb.Append(ControlChars.Quote)
			sb.Append(name)
			sb.Append(ControlChars.Quote)
			sb.Append(ControlChars.CrLf)
			sb.Append(TextConverter.ByteArrayToText(imageBytes))
			sb.Append("-->")
			Return sb.ToString()
		End Function

		Public Shared Sub CopyHTMLText(ByVal HTMLText As String)
			' Create the HTML clipboard header
			Dim ClipboardHeaderStart As String = "Version:0.9" & vbCr & "StartHTML:-1" & vbCr & "EndHTML:-1" & vbCr & "StartFragment:0000000000" & vbCr & "EndFragment:0000000000" & vbCr
			' Create the HTML clipboard header with the proper offsets
			Dim ClipboardHeaderWithOffset As String = ClipboardHeaderStart & HTMLText
			ClipboardHeaderWithOffset = Replace(ClipboardHeaderWithOffset, "StartFragment:0000000000", "StartFragment:" & Format$(Len(ClipboardHeaderStart), "0000000000"))
			' The placeholders and the formatted offsets are both ten digits, so the replacements
			' keep the header length unchanged and the offsets stay valid. The header is 84
			' characters, so StartFragment becomes 0000000084 and EndFragment is 84 plus the
			' UTF-8 byte length of HTMLText.
			ClipboardHeaderWithOffset = Replace(ClipboardHeaderWithOffset, "EndFragment:0000000000", "EndFragment:" & Format$(Encoding.UTF8.GetByteCount(ClipboardHeaderWithOffset), "0000000000"))
			' Put the text on the clipboard using the HTML Format flag
			Dim ms As MemoryStream = New MemoryStream(Encoding.UTF8.GetBytes(ClipboardHeaderWithOffset), False)
			' The payload is UTF-8 bytes, which matches the byte count used for EndFragment. The
			' False argument means the data is not kept on the clipboard after the application
			' exits.
			Clipboard.SetDataObject(New DataObject("HTML Format", ms), False)
		End Sub

		''' <summary>
		''' AfterText is a regex pattern, so its special characters act as syntax. With
		''' TryReplaceHoleTag, the method first looks for a whole element on one line that contains
		''' AfterText ("." does not cross line breaks here) and inserts after its closing tag.
		''' Otherwise it inserts after the first match of AfterText, wrapped in &lt;tt&gt;. For
		''' "&lt;p&gt;Hi&lt;/p&gt;", "Hi" and "&lt;hr&gt;" the first search gives
		''' "&lt;p&gt;Hi&lt;/p&gt;&lt;hr&gt;" and the fallback gives
		''' "&lt;p&gt;Hi&lt;tt&gt;&lt;hr&gt;&lt;/tt&gt;&lt;/p&gt;". Returns Nothing when neither
		''' search matches.
		''' </summary>
		Public Shared Function InsertHTMLPartAfter(ByVal HTMLText As String, ByVal HtmlPartToInsert As String, ByVal AfterText As String, ByVal TryReplaceHoleTag As Boolean, ByVal AfterTextNeedsHTMLEncode As Boolean) As String
			Dim r As String = Nothing
			Dim s As String = ""
			Dim m As Match = Nothing

			If AfterTextNeedsHTMLEncode Then
				' Encoding happens before the pattern is built, so "&" in AfterText matches
				' "&amp;" in the HTML.
				AfterText = HttpUtility.HtmlEncode(AfterText)
			End If

			If TryReplaceHoleTag Then
				s = "<([A-Z][A-Z0-9]*)\b[^>]*>(.*?)" & AfterText & "(.*?)</\1>"
				m = Regex.Match(HTMLText, s, RegexOptions.IgnoreCase Or RegexOptions.Multiline)
			End If

			If Not m Is Nothing AndAlso m.Success Then
				Dim s1 As String = HTMLText.Substring(0, m.Index + m.Length)
				Dim s2 As String = HTMLText.Substring(m.Index + m.Length)
				r = s1 + HtmlPartToInsert + s2
			Else
				s = AfterText
				m = Regex.Match(HTMLText, s, RegexOptions.IgnoreCase Or RegexOptions.Multiline)
				If m.Success Then
					Dim s1 As String = HTMLText.Substring(0, m.Index + m.Length)
					Dim s2 As String = HTMLText.Substring(m.Index + m.Length)
					r = s1 + "<tt>" + HtmlPartToInsert + "</tt>" + s2
				End If
			End If
			Return r
		End Function

	End Class
End Namespace
