' Converts between rich text in a WinForms RichTextBox and bw2html markup, which is HTML wrapped
' in a bw2html element, and also turns that markup into plain text or a standalone HTML page.
' Rtf2Html walks the box one character at a time and groups characters into runs by the Style that
' a CssStyle resolves from their font, colour and alignment. It then writes p, li, ul and span
' elements. Html2Rtf and its copy-paste variant split the markup into tags with one regular
' expression and replay the text between tags into a box with the matching styles. Images pass
' between the two directions through a dictionary keyed by metafile hash, which InsertImages fills
' with either an Image or a "guid:" reference that Rtf2Html reads back.
Imports System.Text
Imports System.Web
Imports System.Text.RegularExpressions
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO

Namespace Tools
Public Class FormattedTextConverter
	''' <summary>
	''' The &lt;!lang&gt; placeholder is replaced at output time: with lang "en" the tag becomes
	''' &lt;bw2html version="1.0" language="en"&gt;, and with no language it becomes &lt;bw2html
	''' version="1.0" &gt;.
	''' </summary>
	Private Const BW2HTML_TAG_OPEN As String = "<bw2html version=""1.0"" <!lang>>"
	Private Const BW2HTML_TAG_CLOSE As String = "</bw2html>"


	''' <summary>
	''' Works in three passes over a scratch RichTextBox loaded with the RTF. The first pass cuts
	''' the text into paragraphs at line feeds, and each paragraph is a list of runs paired with
	''' their Style. The second pass merges neighbouring plain paragraphs that share the same p
	''' style. The third pass writes the markup, opening and closing ul at the paragraph indexes
	''' where the bullet state changed.
	''' </summary>
	Public Shared Function Rtf2Html(ByVal rtf As String, ByVal currentStyle As CssStyle, ByVal xDpi As Single, ByVal yDpi As Single, ByVal ImageList As Dictionary(Of Integer, Object), Optional ByVal lang As String = "") As String
		Dim Html As String = ""
		Dim rtb As New System.Windows.Forms.RichTextBox
		rtb.Rtf = rtf
		Dim paragraphs As New List(Of List(Of String))
		Dim paragraphsStyles As New List(Of List(Of Style))
		Dim tmpStrings As New List(Of String)
		Dim tmpStyles As New List(Of Style)
		' Holds the paragraph indexes where the bullet state toggles, in order, so even positions
		' open a list and odd positions close one.
		Dim tmpBullets As New List(Of Integer)
		Dim tmp As String = ""
		Dim currentStyleKey As Style = Nothing
		Dim isBulleted As Boolean = False
		Dim i As Integer
		For i = 0 To rtb.TextLength - 1
			rtb.Select(i, 1)
			If Not rtb.SelectionBullet = isBulleted Then
				tmpBullets.Add(paragraphs.Count)
				isBulleted = rtb.SelectionBullet
			End If
			Dim selChat As String = ""
			' An embedded object is emitted only if its metafile hash is already in ImageList;
			' otherwise selChat stays empty and the object adds nothing.
			If rtb.SelectionType = RichTextBoxSelectionTypes.Object Then
				Dim metafileHashCode As Integer = ImageTools.GetMetafileHashCode(rtb.SelectedRtf)
				If ImageList.ContainsKey(metafileHashCode) Then
					Dim value As Object = ImageList(metafileHashCode)
					Dim size As Size = ImageTools.GetRtfImageSize(rtb.SelectedRtf, xDpi, yDpi)
					' Entries stored as "guid:<id>" by InsertImages are written as a documentGUID
					' reference; Substring(5) drops the five-character "guid:" prefix. Any other
					' value is treated as an Image, and a failed cast or encode leaves the image
					' out.
					If value.ToString.IndexOf("guid") = 0 Then
						selChat = "<img width=""" & size.Width.ToString & """ height=""" & size.Height.ToString & """ documentGUID=""" & value.ToString.Substring(5) & """/>"
					Else
						Try
							selChat = ImageTools.ToHtmlImage(DirectCast(value, Image), size)
						Catch ex As Exception

						End Try

					End If
				End If
			Else

				Select Case rtb.SelectionType
					Case RichTextBoxSelectionTypes.Empty
						Continue For
					Case Else
						' Control characters such as CR and LF add no text; they still count for
						' the style and paragraph logic below.
						selChat = IIf(Char.IsControl(rtb.SelectedText.Chars(0)), "", rtb.SelectedText.Chars(0))
						selChat = HttpUtility.HtmlEncode(selChat)
						If Asc(rtb.SelectedText.Chars(0)) = 9 Then
							selChat = "<span class=""tab""></span>"
						End If
				End Select
			End If
			' A line feed closes the current paragraph. The new paragraph then opens with the LF's
			' own run, whose text is empty because LF is a control character.
			If Asc(rtb.SelectedText.Chars(0)) = 10 Then
				tmpStrings.Add(tmp)
				tmpStyles.Add(currentStyleKey)
				paragraphs.Add(tmpStrings)
				paragraphsStyles.Add(tmpStyles)
				tmpStrings = New List(Of String)
				tmpStyles = New List(Of Style)
				tmp = ""
				currentStyleKey = Nothing
			End If
			Dim newStyleKey As Style = Nothing
			' Without a CssStyle, every character gets a fresh Style instance, so the identity
			' test below never matches and each character becomes its own run.
			If currentStyle Is Nothing Then
				newStyleKey = New Style
			Else
				' Prefers a style for the tag that matches the bullet state, then falls back to a
				' lookup with an empty tag.
				newStyleKey = GetStyleInCss(rtb, currentStyle, IIf(isBulleted, "li", "p"))
				If newStyleKey Is Nothing Then
					newStyleKey = GetStyleInCss(rtb, currentStyle, "")
				End If
			End If
			' Runs are merged by reference equality of the looked-up Style. The three branches
			' start a run, extend it, or flush it and start another. The final character falls
			' through to the flush below, which closes the last paragraph.
			If tmp = "" Then
				tmp &= selChat
				currentStyleKey = newStyleKey
				If i < rtb.TextLength - 1 Then
					Continue For
				End If
			ElseIf currentStyleKey Is newStyleKey Then
				tmp &= selChat
				If i < rtb.TextLength - 1 Then
					Continue For
				End If
			Else
				tmpStrings.Add(tmp)
				tmpStyles.Add(currentStyleKey)
				tmp = selChat
				currentStyleKey = newStyleKey
				If i < rtb.TextLength - 1 Then
					Continue For
				End If
			End If
			tmpStrings.Add(tmp)
			tmpStyles.Add(currentStyleKey)
			paragraphs.Add(tmpStrings)
			paragraphsStyles.Add(tmpStyles)
			tmpStrings = New List(Of String)
			tmpStyles = New List(Of Style)
			tmp = ""
			currentStyleKey = Nothing
			Exit For
		Next

		isBulleted = False
		Dim previousParagraph As Style = Nothing
		Dim paragraphsToRemove As New List(Of Integer)
		' For example, three plain paragraphs A, B and C resolving to the same p style become
		' A<br/>B in place of B and then A<br/>B<br/>C in place of C. A and B are marked for
		' removal, and only the last one is written out.
		For i = 0 To paragraphs.Count - 1
			' The bullet state toggles before the skip, so paragraphs inside a list reset the
			' merge chain and are never merged.
			If tmpBullets.IndexOf(i) >= 0 Then isBulleted = Not isBulleted
			tmpStrings = paragraphs(i)
			tmpStyles = paragraphsStyles(i)
			If isBulleted Then previousParagraph = Nothing : Continue For
			Dim newParagraphStyle As Style = Nothing
			For Each s As Style In tmpStyles
				If Not s Is Nothing AndAlso String.Equals(s.TagName, "p", StringComparison.InvariantCultureIgnoreCase) Then
					newParagraphStyle = s
					Exit For
				End If
			Next
			If Not newParagraphStyle Is Nothing Then
				If previousParagraph Is Nothing OrElse Not previousParagraph Is newParagraphStyle Then
					previousParagraph = newParagraphStyle
				ElseIf previousParagraph Is newParagraphStyle Then
					tmpStrings.Insert(0, "<br/>" & vbCrLf)
					tmpStyles.Insert(0, newParagraphStyle)
					' The earlier paragraph's lists are prepended in place. A chain of merges
					' therefore keeps growing into the latest paragraph of the chain.
					tmpStrings.InsertRange(0, paragraphs(i - 1))
					tmpStyles.InsertRange(0, paragraphsStyles(i - 1))
					paragraphsToRemove.Add(i - 1)
				End If
			Else
				previousParagraph = Nothing
			End If
		Next

		isBulleted = False
		previousParagraph = Nothing
		For i = 0 To paragraphs.Count - 1
			Dim completeParagraph As String = ""
			' Removed paragraphs still toggle the bullet state and write ul tags, because this
			' check runs before the removal skip.
			If tmpBullets.IndexOf(i) >= 0 Then
				isBulleted = Not isBulleted
				If tmpBullets.IndexOf(i) Mod 2 = 0 Then
					Html &= "<ul>"
				Else
					Html &= "</ul>"
				End If
			End If
			If paragraphsToRemove.IndexOf(i) >= 0 Then Continue For
			tmpStrings = paragraphs(i)
			tmpStyles = paragraphsStyles(i)
			Dim newParagraphStyle As Style = Nothing
			For Each s As Style In tmpStyles
				If Not s Is Nothing AndAlso String.Equals(s.TagName, IIf(isBulleted, "li", "p"), StringComparison.InvariantCultureIgnoreCase) Then
					newParagraphStyle = s
					Exit For
				End If
			Next
			' Runs with no style, with the paragraph's own style, or with another style for the
			' same tag are written bare. Any other non-empty run is wrapped in a span carrying its
			' class.
			For j As Integer = 0 To tmpStrings.Count - 1
				If tmpStyles(j) Is Nothing Then
					completeParagraph &= tmpStrings(j)
				ElseIf tmpStyles(j) Is newParagraphStyle Then
					completeParagraph &= tmpStrings(j)
				ElseIf Not tmpStyles(j) Is newParagraphStyle AndAlso tmpStyles(j).TagName = IIf(isBulleted, "li", "p") Then
					completeParagraph &= tmpStrings(j)
				Else
					If Not tmpStrings(j) = "" Then
						completeParagraph &= "<span class=""" & tmpStyles(j).ClassName & """>" & tmpStrings(j) & "</span>"
					End If
				End If
			Next
			' An empty paragraph is marked with <br/> so that it can be recognised below and
			' written as an empty element.
			If completeParagraph = "" Then completeParagraph = "<br/>"
			If isBulleted Then
				If newParagraphStyle Is Nothing Then
					Html &= "<li>" & completeParagraph & vbCrLf & "</li>" & vbCrLf
				ElseIf newParagraphStyle.ClassName = "" Then
					Html &= "<li>" & completeParagraph & "</li>" & vbCrLf
				Else
					Html &= "<li class=""" & newParagraphStyle.ClassName & """>" & completeParagraph & "</li>" & vbCrLf
				End If
				' Closes an open list when the document ends inside it.
				If i >= paragraphs.Count - 1 Then Html &= "</ul>"
			Else
				If newParagraphStyle Is Nothing Then
					If completeParagraph.Trim = "<br/>" Then
						Html &= "<p></p>" & vbCrLf 'if the paragraph is empty Word won't set a style and you won ant to keep its alignment when converting again but it's important that the br goes away
					Else
						Html &= "<p>" & completeParagraph & "</p>" & vbCrLf
					End If
				ElseIf newParagraphStyle.ClassName = "" Then
					If completeParagraph.Trim = "<br/>" Then
						Html &= "<p></p>" & vbCrLf 'if the paragraph is empty Word won't set a style and you won ant to keep its alignment when converting again but it's important that the br goes away
					Else
						Html &= "<p>" & completeParagraph & "</p>" & vbCrLf
					End If
				Else
					If completeParagraph.Trim = "<br/>" Then
						Html &= "<p class=""" & newParagraphStyle.ClassName & """></p>" & vbCrLf 'if the paragraph is empty Word won't set a style and you won ant to keep its alignment when converting again but it's important that the br goes away
					Else
						Html &= "<p class=""" & newParagraphStyle.ClassName & """>" & completeParagraph & "</p>" & vbCrLf
					End If

				End If
			End If
			newParagraphStyle = Nothing
		Next
		rtb.Dispose()
		' Callers get back a single string wrapped in the bw2html element, with an optional
		' language attribute.
		If lang = "" Then
			Return BW2HTML_TAG_OPEN.Replace("<!lang>", "") & Html & BW2HTML_TAG_CLOSE
		Else
			Return BW2HTML_TAG_OPEN.Replace("<!lang>", "language=""" & lang & """") & Html & BW2HTML_TAG_CLOSE
		End If
	End Function

	''' <summary>
	''' Builds the result in a throwaway RichTextBox and returns its RTF. The language found in the
	''' bw2html tag comes back through lang, and ImageList is created if Nothing and gains any
	''' decoded images.
	''' </summary>
	Public Shared Function Html2Rtf(ByVal rtcHtml As String, ByVal usedStyle As CssStyle, ByRef ImageList As Dictionary(Of Integer, Object), ByRef lang As String) As String
		Dim tmp As New RichTextBox
		Html2RtfInner(rtcHtml, tmp, usedStyle, ImageList, False, lang)
		Dim result As String = tmp.Rtf
		tmp.Dispose()
		Return result
	End Function

	''' <summary>
	''' Clears the current selection first, so the pasted content replaces it and is inserted at the
	''' caret rather than appended at the end.
	''' </summary>
	Public Shared Sub Html2Rtf4CopyPaste(ByVal rtcHtml As String, ByVal rtb As RichTextBox, ByVal usedStyles As CssStyle, ByRef ImageList As Dictionary(Of Integer, Object))
		rtb.SelectedText = ""
		Html2RtfInner(rtcHtml, rtb, usedStyles, ImageList, True, "")
	End Sub

	''' <summary>
	''' Shared engine for both conversions. Self-closing img tags become ?imgN? placeholders first,
	''' then line breaks and tabs are stripped. Each tag opens or closes an entry on a stack of
	''' (tag, Style), and the text between one tag and the next is inserted with the style at the
	''' top of the stack. Finally the placeholders are swapped for RTF images.
	''' </summary>
	Private Shared Sub Html2RtfInner(ByVal rtcHtml As String, ByVal rtb As RichTextBox, ByVal usedStyles As CssStyle, ByRef ImageList As Dictionary(Of Integer, Object), ByVal IsCopyPaste As Boolean, ByRef Language As String)
		If ImageList Is Nothing Then ImageList = New Dictionary(Of Integer, Object)
		Dim paragraphStyle As Style = Nothing
		Dim listParagraphStyle As Style = Nothing
		Dim IsFirstParagraph As Boolean = False
		Dim IsLastParagraph As Boolean = False
		Dim cntEmptyBR As Integer = 0
		Dim nParagraph As Integer = 0
		' When pasting, records the styles at the caret and whether the paste starts and ends on
		' paragraph boundaries. These decide below whether the pasted first and last paragraphs
		' keep the target's paragraph style.
		If IsCopyPaste Then
			If Not usedStyles Is Nothing Then
				paragraphStyle = GetStyleInCss(rtb, usedStyles, "p")
				listParagraphStyle = GetStyleInCss(rtb, usedStyles, "li")
			End If
			If rtb.SelectionStart = 0 OrElse Asc(rtb.Text.Chars(rtb.SelectionStart - 1)) = 10 Then
				IsFirstParagraph = True
			End If
			If rtb.SelectionStart + rtb.SelectedText.Length = rtb.TextLength OrElse Asc(rtb.Text.Chars(rtb.SelectionStart + rtb.SelectedText.Length)) = 10 Then
				IsLastParagraph = True
			End If
		End If
		' Must run before the tag regex so img tags, with their long attributes, are not parsed as
		' formatting tags.
		Dim imgArray As List(Of String) = ReplaceImages(rtcHtml)
		Dim tagsStyles As New Stack(Of KeyValuePair(Of String, Style))
		Dim IsFirstListParagraph As Boolean = False
		Dim IsList As Boolean = False
		rtcHtml = Regex.Replace(rtcHtml, "\n|\r|\t", "")
		rtcHtml = Regex.Replace(rtcHtml, "<span class=""tab""></span>", Chr(9))
		' Captures an optional closing slash, the tag name, any number of quoted attributes and a
		' self-closing slash. Group("attValue").Value returns the last attribute value matched, so
		' <p class="x"> yields "x".
		Dim bw2tags As MatchCollection = Regex.Matches(rtcHtml, "\<(?<tagClose>/)?(?<tagName>[a-zA-Z0-9]+)(?:\s+(?<attName>[a-zA-Z]+)\s*=\s*""(?<attValue>[^""]*)"")*(?<emptyTag>/)?\>")
		If IsCopyPaste Then

			For i As Integer = 0 To bw2tags.Count - 1
				Dim tagName As String = bw2tags(i).Groups("tagName").Value.ToLower(System.Globalization.CultureInfo.InvariantCulture)
				' Counts paragraph breaks in the pasted markup: every br, empty <p/>, </p> and
				' </li>. For example, three p elements give nParagraph = 3.
				If tagName = "br" Or (tagName = "p" And bw2tags(i).Groups("emptyTag").Value <> "") Or ((tagName = "p" Or tagName = "li") And bw2tags(i).Groups("tagClose").Value <> "") Then
					nParagraph += 1
				End If
			Next
		End If
		For i As Integer = 0 To bw2tags.Count - 1
			If Not IsCopyPaste AndAlso bw2tags(i).Groups("tagName").Value.ToLower(System.Globalization.CultureInfo.InvariantCulture) = "bw2html" AndAlso bw2tags(i).Groups("tagClose").Value = "" AndAlso bw2tags(i).Value.IndexOf("language") >= 0 Then
				' Reads the value between the first pair of quotes that follows the word
				' "language" in the opening tag.
				Dim start As Integer = bw2tags(i).Value.IndexOf("""", bw2tags(i).Value.IndexOf("language")) + 1
				Dim length As Integer = bw2tags(i).Value.IndexOf("""", start) - start
				Language = bw2tags(i).Value.Substring(start, length)
			End If

			If bw2tags(i).Groups("tagName").Value.ToLower(System.Globalization.CultureInfo.InvariantCulture) = "br" Then
				Dim tmpCursor As Integer = rtb.TextLength
				' Normal conversion appends at the end of the box; copy-paste inserts just after
				' the current selection.
				If IsCopyPaste Then tmpCursor = rtb.SelectionStart + rtb.SelectionLength
				rtb.Select(tmpCursor, 0)
				rtb.SelectedText &= vbCrLf
				cntEmptyBR += 1
			Else

				' A closing tag that arrives with an empty stack is handled like an opening tag,
				' so an unbalanced close never pops an empty stack.
				If bw2tags(i).Groups("tagClose").Value = "" OrElse tagsStyles.Count = 0 Then
					If usedStyles IsNot Nothing Then
						' Looks up a style by tag and class first, then by class alone, using
						' lower-cased names.
						Dim pstyle As Style = usedStyles.GetStyle(bw2tags(i).Groups("tagName").Value.ToLower(System.Globalization.CultureInfo.InvariantCulture), bw2tags(i).Groups("attValue").Value.ToLower(System.Globalization.CultureInfo.InvariantCulture))
						If pstyle Is Nothing Then pstyle = usedStyles.GetStyle("", bw2tags(i).Groups("attValue").Value.ToLower(System.Globalization.CultureInfo.InvariantCulture))
						Dim s As New KeyValuePair(Of String, Style)(bw2tags(i).Groups("tagName").Value.ToLower(System.Globalization.CultureInfo.InvariantCulture), pstyle)
						If s.Key = "ul" Then IsList = True
						If IsCopyPaste Then
							If s.Key = "p" OrElse s.Key = "li" Then
								' In copy-paste, the first p or li adds no line break so the text
								' joins the paragraph at the caret. Each later one inserts a break
								' and advances cntEmptyBR, which tracks which pasted paragraph the
								' following text falls in.
								If IsFirstListParagraph = False Then
									IsFirstListParagraph = True
								Else
									rtb.Select(rtb.SelectionStart + rtb.SelectionLength, 0)
									rtb.SelectedText &= vbCrLf
									cntEmptyBR += 1
								End If
							End If
						Else
							' In normal conversion a new p or li starts on a fresh line unless the
							' box is still empty. A p also clears bullets for the new line.
							If Not rtb.Text = "" Then
								If s.Key = "p" OrElse s.Key = "li" Then
									rtb.Select(rtb.TextLength, 0)
									rtb.SelectedText &= vbCrLf
									If s.Key = "p" Then rtb.SelectionBullet = False
								End If
							End If
						End If

						tagsStyles.Push(s)
					Else
						' Without a style sheet nothing is pushed, so only line breaks are
						' recreated and the text is inserted with no formatting.
						Dim tagKey As String = bw2tags(i).Groups("tagName").Value.ToLower(System.Globalization.CultureInfo.InvariantCulture)
						If bw2tags(i).Groups("tagClose").Value = "" AndAlso (tagKey = "p" OrElse tagKey = "li") Then
							If IsCopyPaste Then
								If IsFirstListParagraph = False Then
									IsFirstListParagraph = True
								Else
									rtb.Select(rtb.SelectionStart + rtb.SelectionLength, 0)
									rtb.SelectedText &= vbCrLf
								End If
							ElseIf Not rtb.Text = "" Then
								rtb.Select(rtb.TextLength, 0)
								rtb.SelectedText &= vbCrLf
							End If
						End If
					End If
				Else
					If bw2tags(i).Groups("tagName").Value.ToLower(System.Globalization.CultureInfo.InvariantCulture) = "ul" Then IsList = False
					tagsStyles.Pop()
				End If
			End If
			' The text between the end of this tag and the start of the next is inserted. Text
			' after the final tag is never inserted, so a closing wrapper tag is needed to flush
			' the last run.
			Dim currentTagEnd As Integer = bw2tags(i).Index + bw2tags(i).Length
			If i < bw2tags.Count - 1 Then
				Dim currentTagLength As String = bw2tags(i + 1).Index - currentTagEnd
				Dim currentText As String = rtcHtml.Substring(currentTagEnd, CInt(currentTagLength))
				If Not currentText = "" Then
					If IsCopyPaste Then
						rtb.Select(rtb.SelectionStart + rtb.SelectionLength, 0)
					Else
						rtb.Select(rtb.TextLength, 0)
					End If
					If tagsStyles.Count > 0 Then
						Dim tagStyle As KeyValuePair(Of String, Style) = tagsStyles.Peek
						If IsCopyPaste Then
							' The tag's own style is used for inline tags, and for any paragraph
							' that is whole in the target. For example, with nParagraph = 3, text
							' at cntEmptyBR 0 uses the tag style only if the paste began a
							' paragraph, text at 2 only if it ended one, and text at 1 always.
							' Otherwise the target's paragraph style captured earlier takes
							' precedence.
							If ((Not tagStyle.Key = "p" AndAlso Not tagStyle.Key = "li") Or (IsFirstParagraph And IsLastParagraph) Or (IsFirstParagraph And cntEmptyBR = 0) Or (IsLastParagraph And cntEmptyBR = nParagraph - 1) Or (cntEmptyBR > 0 And cntEmptyBR < nParagraph - 1)) Then
								If Not tagStyle.Value Is Nothing Then
									rtb.SelectionFont = tagStyle.Value.Font
									rtb.SelectionColor = tagStyle.Value.Color
								End If
							ElseIf tagStyle.Key = "li" Then
								If Not listParagraphStyle Is Nothing Then
									rtb.SelectionFont = listParagraphStyle.Font
									rtb.SelectionColor = listParagraphStyle.Color
								ElseIf Not tagStyle.Value Is Nothing Then
									rtb.SelectionFont = tagStyle.Value.Font
									rtb.SelectionColor = tagStyle.Value.Color
								End If
							Else
								If Not paragraphStyle Is Nothing Then
									rtb.SelectionFont = paragraphStyle.Font
									rtb.SelectionColor = paragraphStyle.Color
								ElseIf Not tagStyle.Value Is Nothing Then
									rtb.SelectionFont = tagStyle.Value.Font
									rtb.SelectionColor = tagStyle.Value.Color
								End If
							End If
						Else
							If Not tagStyle.Value Is Nothing Then
								rtb.SelectionFont = tagStyle.Value.Font
								rtb.SelectionColor = tagStyle.Value.Color
								' Only normal conversion applies indent and alignment, so pasting
								' never changes the target paragraph's layout.
								rtb.SelectionIndent = tagStyle.Value.TextIndent
								If tagStyle.Key = "p" OrElse tagStyle.Key = "li" Then
									rtb.SelectionAlignment = tagStyle.Value.TextAlign
								End If
							End If
						End If
						' The bullet state comes from whether an unclosed ul is open.
						rtb.SelectionBullet = IsList

						' An outside bullet position is rendered as a 20-pixel hanging indent.
						If IsList AndAlso Not tagStyle.Value Is Nothing AndAlso tagStyle.Value.BulletIndent = "outside" Then rtb.SelectionHangingIndent = 20
					End If
					' The text is HTML-decoded only now, so entities such as &lt; could not be
					' mistaken for tags by the regex.
					rtb.SelectedText &= HttpUtility.HtmlDecode(currentText)
				End If
			End If
		Next
		InsertImages(rtb, imgArray, ImageList)
	End Sub

	''' <summary>
	''' Follows the same tag walk as Html2RtfInner but only emits text. br becomes CRLF, each p or
	''' li after the first starts a new line, and img tags are dropped.
	''' </summary>
	Public Shared Function Html2Text(ByVal rtcHtml As String) As String
		Dim noFormattedText As String = ""
		Dim tagsStyles As New Stack(Of String)
		rtcHtml = Regex.Replace(rtcHtml, "\n|\r|\t", "")
		rtcHtml = Regex.Replace(rtcHtml, "<span class=""tab""></span>", Chr(9))
		rtcHtml = Regex.Replace(rtcHtml, "\<img[^\>]*\>", "")
		Dim bw2tags As MatchCollection = Regex.Matches(rtcHtml, "\<(?<tagClose>/)?(?<tagName>[a-zA-Z0-9]+)(?:\s+(?<attName>[a-zA-Z]+)\s*=\s*""(?<attValue>[^""]*)"")*(?<emptyTag>/)?\>")
		For i As Integer = 0 To bw2tags.Count - 1
			If bw2tags(i).Groups("tagName").Value.ToLower(System.Globalization.CultureInfo.InvariantCulture) = "br" Then
				noFormattedText &= vbCrLf
			Else
				If bw2tags(i).Groups("tagClose").Value = "" OrElse tagsStyles.Count = 0 Then
					Dim tagName As String = bw2tags(i).Groups("tagName").Value.ToLower(System.Globalization.CultureInfo.InvariantCulture)
					If noFormattedText <> "" Then
						If tagName = "p" OrElse tagName = "li" Then
							noFormattedText &= vbCrLf
						End If
					End If
					tagsStyles.Push(tagName)
				Else
					tagsStyles.Pop()
				End If
			End If
			Dim currentTagEnd As Integer = bw2tags(i).Index + bw2tags(i).Length
			If i + 1 < bw2tags.Count Then
				Dim currentTagLength As String = bw2tags(i + 1).Index - currentTagEnd
				Dim currentText As String = rtcHtml.Substring(currentTagEnd, CInt(currentTagLength))
				If Not currentText = "" Then
					noFormattedText &= HttpUtility.HtmlDecode(currentText)
				End If
			End If
		Next
		Return noFormattedText
	End Function

	''' <summary>
	''' Replaces each self-closing img tag in html in place with a numbered placeholder and returns
	''' the tags in that order. For example, two images become ?img0? and ?img1?, and the list index
	''' equals the number in the placeholder.
	''' </summary>
	Private Shared Function ReplaceImages(ByRef html As String) As List(Of String)
		Dim ImageList As New List(Of String)
		Dim m As Match = Regex.Match(html, "\<img[^\>]+/\>")
		Dim index As Integer = 0
		Do While m.Success
			ImageList.Add(m.Value)
			html = html.Remove(m.Index, m.Value.Length)
			html = html.Insert(m.Index, "?img" & index.ToString & "?")
			m = Regex.Match(html, "\<img[^\>]+/\>")
			index += 1
		Loop
		Return ImageList
	End Function

	''' <summary>
	''' Rescans the box text from the start after each replacement, because removing a placeholder
	''' and inserting RTF shift every later position. A placeholder with an out-of-range index or an
	''' undecodable image is still removed, just with nothing put in its place.
	''' </summary>
	Private Shared Sub InsertImages(ByVal rtb As RichTextBox, ByVal images As List(Of String), ByRef ImageList As Dictionary(Of Integer, Object))
		Dim m As Match = Regex.Match(rtb.Text, "\?img(?<index>\d+)\?")
		Dim index As Integer
		Do While m.Success = True
			rtb.Select(m.Index, m.Value.Length)
			rtb.SelectedText = ""
			If m.Groups("index").Value = "" Then
				m = Regex.Match(rtb.Text, "\?img(?<index>\d+)\?")
			Else
				index = Integer.Parse(m.Groups("index").Value)
				If index > images.Count - 1 OrElse index < 0 Then
					m = Regex.Match(rtb.Text, "\?img(?<index>\d+)\?")
				Else
					Dim DocumentGUID As String = ""
					Dim Size As Size
					Dim img As Image = ImageTools.FromHtmlImage(images(index), Size, DocumentGUID)
					If img Is Nothing Then
						m = Regex.Match(rtb.Text, "\?img(?<index>\d+)\?")
					Else
						Dim rtfImage As String = ImageTools.ToRtfImage(img, Size)
						Dim metafileHashCode As Integer = ImageTools.GetMetafileHashCode(rtfImage)
						' Only the first image with a given hash is registered, and a document
						' GUID is stored as "guid:<id>" so that Rtf2Html can write it back as a
						' reference.
						If Not ImageList.ContainsKey(metafileHashCode) Then
							If DocumentGUID <> "" Then
								ImageList(metafileHashCode) = "guid:" & DocumentGUID
							Else
								ImageList(metafileHashCode) = img
							End If
						End If
						rtb.SelectedRtf = rtfImage
						m = Regex.Match(rtb.Text, "\?img(?<index>\d+)\?")
					End If
				End If
			End If
		Loop
	End Sub

	''' <summary>
	''' Returns Nothing when the selection has mixed fonts, where SelectionFont is Nothing, or an
	''' empty colour, so callers must handle a missing style. The default tagName makes a lookup
	''' with no tag, while any other value, including "", is passed on as the tag.
	''' </summary>
	Public Shared Function GetStyleInCss(ByVal rtb As RichTextBox, ByVal styles As CssStyle, Optional ByVal tagName As String = "default") As Style
		If rtb.SelectionFont Is Nothing OrElse rtb.SelectionColor = Color.Empty Then Return Nothing
		Dim key As New Style
		' The font is cloned so the key does not hold the box's own Font object.
		key.Font = CType(rtb.SelectionFont.Clone, Font)
		key.Color = rtb.SelectionColor
		key.TextAlign = rtb.SelectionAlignment
		If tagName = "default" Then
			Return styles.GetStyle(key)
		Else
			Return styles.GetStyle(key, tagName)
		End If
	End Function
	''' <summary>
	''' ritorna lo stile del paragrafo in cui è posizionato il cursore
	''' </summary>
	''' <param name="cursor">default=position cursor</param>
	''' <returns>the found the Style or Nothing</returns>
	Public Shared Function GetParagraphStyle(ByVal RichTextControl As RichTextBox, ByVal currentStyle As CssStyle, Optional ByVal cursor As Integer = -1) As Style
		' Works on a scratch copy of the control's RTF, so the caller's selection is left
		' untouched.
		Dim startCharPos As Integer = -1, SelectCharQty As Integer, inizio As Integer, fine As Integer
		Dim rtb As New RichTextBox
		Dim s As Style
		rtb.Rtf = RichTextControl.Rtf
		'select one char 
		rtb.Select(IIf(cursor < 0, RichTextControl.SelectionStart, cursor), 0)

		inizio = rtb.SelectionStart
		fine = inizio
		If fine <> 0 Then
			rtb.Select(fine - 1, 1)
			'find start position of paragraph 
			Do
				' Walks backwards from the character before the cursor until a line feed. It
				' returns the first character whose style resolves to a p, or to an li when that
				' character is bulleted.
				If Asc(rtb.SelectedText) <> 10 Then
					s = GetStyleInCss(rtb, currentStyle, IIf(rtb.SelectionBullet, "li", "p"))
					If Not s Is Nothing AndAlso s.TagName = IIf(rtb.SelectionBullet, "li", "p") Then rtb.Dispose() : Return s
					fine -= 1
					'check for first char of text
					If fine = 0 Then
						startCharPos = 0
						Exit Do
					End If
					rtb.Select(fine - 1, 1)
				Else
					Exit Do
				End If
			Loop
		End If
		startCharPos = fine

		fine = inizio
		If fine <> rtb.TextLength Then
			rtb.Select(fine, 1)
			'find ending position of paragraph 

			Do
				' If the backward walk found nothing, the walk continues forwards to the next line
				' feed with the same test, and the function returns Nothing if no character
				' matches.
				If Asc(rtb.SelectedText) <> 10 Then
					fine += 1
					If fine = rtb.TextLength Then Exit Do
					rtb.Select(fine, 1)
				Else
					Exit Do
				End If
				s = GetStyleInCss(rtb, currentStyle, IIf(rtb.SelectionBullet, "li", "p"))
				If Not s Is Nothing AndAlso s.TagName = IIf(rtb.SelectionBullet, "li", "p") Then rtb.Dispose() : Return s
			Loop
		End If
		SelectCharQty = fine - startCharPos + 1
		rtb.Dispose()
		Return Nothing
	End Function

	Public Shared Sub SetStyle(ByVal rtf As RichTextBox, ByVal s As Style)
		If Not s Is Nothing Then
			rtf.SelectionFont = s.Font
			rtf.SelectionColor = s.Color
		End If
	End Sub

	''' <summary>
	''' Finds word boundaries at a space, tab or line feed on either side of the caret. For example,
	''' in "ab cd" with the caret at 4, the start is 3 and the length is 2, so "cd" is selected. A
	''' caret in the last word selects up to the end of the text.
	''' </summary>
	Public Shared Sub SelectWholeWord(ByVal RichTextControl As RichTextBox)
		Dim inizio As Integer = RichTextControl.SelectionStart, i As Integer = inizio, SParola As Integer = 0, EParola As Integer = 0, ch As Char = ""

		While i > 0
			i = i - 1
			ch = RichTextControl.Text(i)
			If ch = " " Or ch = vbTab Or Asc(ch) = 10 Then SParola = i + 1 : Exit While
		End While

		i = inizio
		EParola = RichTextControl.TextLength - SParola
		While i < RichTextControl.TextLength
			ch = RichTextControl.Text(i)
			If ch = " " Or ch = vbTab Or Asc(ch) = 10 Then EParola = i - SParola : Exit While
			i = i + 1
		End While
		RichTextControl.Select(SParola, EParola)

	End Sub
	''' <summary>
	''' select the whole paragraph
	''' </summary>
	Public Shared Sub SelectWholeParagraph(ByVal RichTextControl As RichTextBox, ByVal currentStyle As CssStyle, Optional ByVal cursor As Integer = -1)
		Dim startCharPos As Integer = -1, SelectCharQty As Integer, inizio As Integer, fine As Integer
		Dim rtb As New RichTextBox
		rtb.Rtf = RichTextControl.Rtf
		'select one char 
		rtb.Select(IIf(cursor < 0, RichTextControl.SelectionStart, cursor), 0)
		With rtb
			inizio = .SelectionStart
			fine = inizio
			If fine <> 0 Then
				.Select(fine - 1, 1)
				'find start position of paragraph 
				Do
					If Asc(.SelectedText) <> 10 Then
						fine -= 1
						'check for first char of text
						If fine = 0 Then
							startCharPos = 0
							Exit Do
						End If
						.Select(fine - 1, 1)
					Else
						Exit Do
					End If
				Loop
			End If
			startCharPos = fine

			' With the default cursor, the end search starts from the last selected character, so
			' a selection that spans several paragraphs grows to cover all of them.
			fine = IIf(cursor < 0, Math.Max(inizio, RichTextControl.SelectionStart + RichTextControl.SelectedText.Length - 1), inizio)

			If fine < .TextLength Then
				.Select(fine, 1)
				'find ending position of paragraph 
				Do
					If Asc(.SelectedText) <> 10 Then
						fine = fine + 1
						If fine = .TextLength Then
							Exit Do
						End If
						.Select(fine, 1)
					Else
						Exit Do
					End If
				Loop
			End If
		End With
		rtb.Dispose()
		' The count includes the closing line feed. For example, in "ab\ncd" with the caret at 1,
		' the start is 0 and the end is 2, so three characters "ab\n" are selected.
		SelectCharQty = fine - startCharPos + 1

		RichTextControl.Select(startCharPos, SelectCharQty)
	End Sub

	Public Shared Function IsBw2Html(ByVal text As String) As Boolean
		If String.IsNullOrEmpty(text) Then Return False
		' Singleline lets the dot match line breaks, so the whole text, apart from surrounding
		' whitespace, must be one bw2html element.
		Return Regex.IsMatch(text, "^\s*<bw2html.*</bw2html>\s*$", RegexOptions.Singleline)
	End Function

	''' <summary>
	''' True when the trimmed text holds nothing besides the bw2html wrapper tags. An empty string
	''' reaches the end of the function without a Return and so yields False.
	''' </summary>
	Public Shared Function IsBW2HtmlEmpty(ByVal html As String) As Boolean
		If html <> "" Then
			html = html.Trim
			html = Replace(html, BW2HTML_TAG_CLOSE, "", , , Microsoft.VisualBasic.CompareMethod.Text)
			If html.StartsWith("<bw2html") Then
				' InStr is one-based, so Substring(last) starts just after the first >. For
				' example, <bw2html version="1.0" ></bw2html> reduces to "" and counts as empty.
				Dim last As Integer = InStr(html, ">", Microsoft.VisualBasic.CompareMethod.Text)
				If last > 0 Then
					html = html.Substring(last)
				End If
			End If
			Return html = ""
		End If
	End Function

	''' <summary>
	''' Wraps the body from GetHtmlBody in a complete page whose head carries the style sheet
	''' rendered by CssStyle from the given CSS text.
	''' </summary>
	Public Shared Function GetHtml(ByVal BW2Html As String, Optional ByVal CSS As String = "") As String
		Dim styles As New CssStyle(CSS)
		Dim retur As New StringBuilder()
		Dim head As String = "<head><style type=""text/css"">" & styles.ToHtmlStyle() & "</style></head>"

		retur.Append("<html>")
		retur.Append(head)
		retur.Append("<body><tt>")
		retur.Append(GetHtmlBody(BW2Html))
		retur.Append("</tt></body></html>")
		Return retur.ToString

	End Function

	''' <summary>
	''' Throws unless the input is a bw2html element. It strips the wrapper and writes each inline
	''' or GUID-referenced image as a PNG file in the portal temp folder, so the returned fragment
	''' points to those files instead of holding the image data.
	''' </summary>
	Public Shared Function GetHtmlBody(ByVal BW2Html As String) As String

		If Not FormattedTextConverter.IsBw2Html(BW2Html) Then
			Throw New Exception("the text is not bw2html")
		End If

		Dim imagePath As String = Portal.CurrentInstance.TempPath
		If Not Directory.Exists(imagePath) Then
			Directory.CreateDirectory(imagePath)
		End If
		BW2Html = Regex.Replace(BW2Html, "<bw2html[^>]+>", "")
		BW2Html = Regex.Replace(BW2Html, BW2HTML_TAG_CLOSE, "")
		' Rewrites self-closing p tags as an open and close pair for ordinary HTML renderers.
		BW2Html = BW2Html.Replace("<p/>", "<p></p>")


		' Matches only img tags whose first attributes are width and height, in that order,
		' followed by an inline or documentGUID attribute.
		Dim p As String = "\<img\s+width=""(?<width>\d+)""\s+height=""(?<height>\d+)""\s+(?<type>inline|documentGUID)=""[^\>]*/>"
		Dim img As Match = Regex.Match(BW2Html, p)

		Dim s As Size = Nothing
		Dim bitmap As Image = Nothing

		Dim index As Integer = 1
		Do While img.Success
			Dim toExtract As String = img.Value
			Dim DocumentGUID As String = ""
			bitmap = ImageTools.FromHtmlImage(toExtract, s, DocumentGUID)


			' The matched tag is always removed. An image that cannot be decoded therefore
			' vanishes from the output instead of staying as a raw tag.
			BW2Html = BW2Html.Remove(img.Index, img.Length)

			If bitmap IsNot Nothing Then
				bitmap.Save(Path.Combine(imagePath, "img" & index.ToString("00000") & ".png"), ImageFormat.Png)
				' The file name uses the match counter, so the third image is saved as
				' img00003.png. The counter also advances for images that could not be decoded.
				BW2Html = BW2Html.Insert(img.Index, "<img width=""" & s.Width.ToString & """ height=""" & s.Height.ToString & """ src=""file:\\" & Path.Combine(imagePath, "img" & index.ToString("00000") & ".png") & """/>")
				bitmap.Dispose()
			End If
			img = Regex.Match(BW2Html, p)
			index += 1
		Loop

		Return BW2Html


	End Function



End Class
End Namespace
