' Provides shared text helpers: formatting byte counts, joining and splitting ID lists, converting
' RTF to HTML or plain text, reducing HTML to text, evaluating simple comparison expressions,
' normalising phone numbers and accented letters, and building full-text and LIKE search strings.
' RTFToHTML drives PushHTMLElement, PopHTMLElement and FlushHTMLElement over three parallel lists
' that together act as one stack of open tags. EvalOr, EvalAnd and EvalIf pass each operand
' through EvalCondition and then EvalBool, which relies on ToBoolean. Both HTML extractors call
' RemoveHTMLComments, RemoveHTMLTagsInner and TrimCRLFs in that order. The only state shared
' between calls is the character table that CleanChar builds on first use.
Imports System.Text.RegularExpressions
Imports System.Globalization

Public Class TextConverter

    ''' <summary>
    ''' Accent-to-base-letter table that CleanChar builds on its first call and every later call
    ''' reuses; it is Nothing until then.
    ''' </summary>
    Private Shared m_EncodingMap As Hashtable
    ''' <summary>
    ''' Divides pos, and total when one is given, by 1024 until the total fits, so both numbers
    ''' share the total's unit. Example: pos 512 with total 2097152 is divided twice and prints
    ''' 0.0/2.0 MB, while pos 1536 with no total prints 1.5 KB. Format uses the current culture's
    ''' separators.
    ''' </summary>
    Public Shared Function FormatFileSize(ByVal pos As Int64, Optional ByVal total As Int64 = 0) As String
        Dim capacity As Double = total
        Dim done As Double = pos
        Dim index As Integer = 0
        Dim ShowTotal As Boolean = True
        ' A total of zero means there is no total: the unit is then chosen from pos alone and only
        ' one number is printed.
        If total = 0 Then
            ShowTotal = False
            total = pos
            capacity = pos
        End If
        Dim units() As String = New String() {"B", "KB", "MB", "GB"}
        ' Scaling stops at GB, so larger values stay in GB with numbers above 1024. A value of
        ' exactly 1024 stays in the smaller unit because the test is strictly greater.
        While capacity > 1024 AndAlso index < units.GetUpperBound(0)
            index = index + 1
            capacity = capacity / 1024.0R
            done = done / 1024.0R
        End While
        ' Plain bytes print as whole numbers; scaled units get one decimal place.
        Dim numberFormat As String = "#,##0"
        If index > 0 Then
            numberFormat = numberFormat & ".0"
        End If
        If ShowTotal Then
            Return Format(done, numberFormat) & "/" & Format(capacity, numberFormat) & " " & units(index)
        Else
            Return Format(done, numberFormat) & " " & units(index)
        End If
    End Function

    ''' <summary>
    ''' Builds a debug-style description. Arrays show their element type and the length of each
    ''' dimension, e.g. Int32(3, 4) for a 3x4 Int32 array. Strings are wrapped in double quotes with
    ''' inner quotes doubled. Anything else shows as {TypeName} followed by its ToString. If any
    ''' step throws, for instance the object's own ToString, only the type name and an ellipsis are
    ''' returned.
    ''' </summary>
    Public Shared Function ObjectToString(ByVal o As Object) As String
        If o Is Nothing Then Return "Nothing"
        Dim Result As String = ""
        Try
            If o.GetType.IsArray Then
                Result = Result & CType(o, Array).GetType().GetElementType().Name
                Result = Result & ("(")
                Dim dim_Renamed As Integer
                For dim_Renamed = 0 To CType(o, Array).Rank - 1
                    If dim_Renamed > 0 Then Result = Result & ", "
                    Result = Result & CType(o, Array).GetLength(dim_Renamed)
                Next
                Result = Result & ")"
            ElseIf TypeOf o Is String Then
                Result = Result & ("""" + Replace(o.ToString, """", """""") + """")
            Else
                Result = Result & ("{" & o.GetType.Name & "} ")
                Result = Result & (o.ToString)
            End If
            Return (Result)
        Catch
            Return ("{" & o.GetType.Name & "}...")
        End Try
    End Function

    ''' <summary>
    ''' Puts the delimiter between numbers only, and a Nothing or empty array yields an empty
    ''' string. Each number appends at least one digit, so the Length test reliably marks every item
    ''' after the first.
    ''' </summary>
    Public Shared Function Join(ByVal ids As Long(), ByVal delimiter As String) As String
        If ids Is Nothing Then Return ""
        Dim IdList As New Text.StringBuilder
        For i As Integer = 0 To ids.GetUpperBound(0)
            If IdList.Length > 0 Then
                IdList.Append(delimiter)
            End If
            IdList.Append(ids(i))
        Next
        Return IdList.ToString
    End Function

    ''' <summary>
    ''' Reverses the Long Join. A Nothing or empty string gives an empty array. Otherwise each
    ''' delimited piece goes through CType, so a non-numeric or empty piece, as in "1,,2", throws
    ''' rather than being skipped.
    ''' </summary>
    Public Shared Function SplitToIDs(ByVal s As String, ByVal delimiter As String) As Long()
        Dim vals() As Long = New Long() {}
        If s = "" Then Return vals
        Dim tmp() As String = Split(s, delimiter)
        ReDim vals(tmp.GetUpperBound(0))
        For i As Integer = 0 To tmp.GetUpperBound(0)
            vals(i) = CType(tmp(i), Long)
        Next
        Return vals
    End Function

    ''' <summary>
    ''' Concatenates ID lists into one comma list, skipping empty and "0" arguments, and afterwards
    ''' turns semicolons inside arguments into commas. Example: ("1;2", "0", "", "3") gives "1,2,3".
    ''' If every argument is skipped, the result is "0" rather than empty.
    ''' </summary>
    Public Shared Function JoinIDList(ByVal ParamArray args() As String) As String
        Dim Result As String = ""
        For i As Integer = 0 To args.GetUpperBound(0)
            If (args(i) <> "") AndAlso (args(i) <> "0") Then
                If Result <> "" Then Result = Result & ","
                Result = Result & args(i)
            End If
        Next
        If Result <> "" Then
            Return Replace(Result, ";", ",")
        Else
            Return "0"
        End If
    End Function

    ''' <summary>
    ''' Thin overload over the Visual Basic runtime Join for string arrays;
    ''' GetFullTextQueryForContains uses it to assemble its term lists.
    ''' </summary>
    Public Shared Function Join(ByVal vals As String(), ByVal delimiter As String) As String
        Return Microsoft.VisualBasic.Join(vals, delimiter)
    End Function

    ''' <summary>
    ''' stackTags, stackPush and stackPop are parallel lists forming one stack of open elements.
    ''' Index n holds the tag name, its opening markup and its closing markup, so all three must
    ''' always change together. A tag that is not open yet is appended and its opening markup is
    ''' emitted. An open tag whose markup is identical is left alone.
    ''' </summary>
    Private Shared Sub PushHTMLElement(ByVal strHTML As Text.StringBuilder, ByVal stackTags As ArrayList, ByVal stackPush As ArrayList, ByVal stackPop As ArrayList, ByVal tag As String, ByVal htmlPush As String, ByVal htmlPop As String)
        Dim tagIndex As Integer = stackTags.LastIndexOf(tag)
        If tagIndex < 0 Then
            stackTags.Add(tag)
            stackPush.Add(htmlPush)
            stackPop.Add(htmlPop)
            strHTML.Append(htmlPush)
            Return
        End If
        If (CType(stackPop(tagIndex), String) = htmlPop) AndAlso (CType(stackPush(tagIndex), String) = htmlPush) Then
            Return
        End If
        ' OK, we have a new tag with different attributes
        ' We will pop all items off until we come to one with the same tag name
        For i As Integer = stackTags.Count - 1 To tagIndex + 1 Step -1
            ' close all subsequent elements
            strHTML.Append(CType(stackPop(i), String))
        Next
        ' This path handles the same tag with new markup. Example: pushing a right-aligned p while
        ' [p, b] is open emits </b></p><p align="right"><b>. Inner elements are closed, the old
        ' element is swapped for the new one, and the inner elements are reopened, so the HTML
        ' stays properly nested.
        strHTML.Append(CType(stackPop(tagIndex), String)) ' Close the old element
        strHTML.Append(htmlPush) ' Open the new element
        ' Only the markup at tagIndex changes and the element keeps its stack position, so
        ' elements opened after it still nest inside it.
        stackPush(tagIndex) = htmlPush
        stackPop(tagIndex) = htmlPop
        ' Now repush all the other elements
        For i As Integer = tagIndex + 1 To stackTags.Count - 1
            strHTML.Append(CType(stackPush(i), String))
        Next
        Return

    End Sub

    ''' <summary>
    ''' Closes one open element without breaking nesting. Everything opened after it is closed, then
    ''' it is closed, then those later elements are reopened, and finally its entry is removed.
    ''' Example: with [b, i] open, popping b emits &lt;/i&gt;&lt;/b&gt;&lt;i&gt; and leaves [i].
    ''' Popping a tag that is not open does nothing.
    ''' </summary>
    Private Shared Sub PopHTMLElement(ByVal strHTML As Text.StringBuilder, ByVal stackTags As ArrayList, ByVal stackPush As ArrayList, ByVal stackPop As ArrayList, ByVal tag As String)
        Dim tagIndex As Integer = stackTags.LastIndexOf(tag)
        If tagIndex < 0 Then Return
        ' We will pop all items off until we come to one with the same tag name
        For i As Integer = stackTags.Count - 1 To tagIndex + 1 Step -1
            ' close all subsequent elements
            strHTML.Append(CType(stackPop(i), String))
        Next
        strHTML.Append(CType(stackPop(tagIndex), String)) ' Close the old element
        For i As Integer = tagIndex + 1 To stackTags.Count - 1
            strHTML.Append(CType(stackPush(i), String))
        Next
        ' All three lists drop the same index so they stay aligned.
        stackPush.RemoveAt(tagIndex)
        stackPop.RemoveAt(tagIndex)
        stackTags.RemoveAt(tagIndex)
    End Sub

    ''' <summary>
    ''' Closes every open element, innermost first, and empties the stack; RTFToHTML calls it once
    ''' at the end so the output has no unclosed tags.
    ''' </summary>
    Private Shared Sub FlushHTMLElement(ByVal strHTML As Text.StringBuilder, ByVal stackTags As ArrayList, ByVal stackPush As ArrayList, ByVal stackPop As ArrayList)
        For i As Integer = stackTags.Count - 1 To 0 Step -1
            strHTML.Append(CType(stackPop(i), String))
        Next
        stackTags.Clear()
        stackPop.Clear()
        stackPush.Clear()
    End Sub

    ''' <summary>
    ''' Loads the RTF into a RichTextBox and walks it one character at a time. Each character is
    ''' selected, and its alignment, bold, underline, italic, strikeout, font name and colour are
    ''' compared with the values remembered from the previous character. Every change opens or
    ''' closes an element through the stack helpers, and then the character itself is written out.
    ''' </summary>
    Public Shared Function RTFToHTML(ByVal RtfText As String) As String
        ' These values match the WinForms HorizontalAlignment members Left, Right and Center,
        ' which SelectionAlignment is compared against.
        Dim Left As Integer = 0
        Dim Right As Integer = 1
        Dim Center As Integer = 2
        Dim B, u, s, i As Boolean
        Dim sFontName As String
        Dim sColorValue As String
        Dim iColor As Integer
        Dim sSelText As Char
        ' iAlign starts at 0, the same value as Left, so text that begins left-aligned opens no p
        ' element until the alignment changes.
        Dim iPos, iAlign As Integer
        Dim strEnd As New RichTextBox
        strEnd.Rtf = RtfText
        Dim strHTML As New Text.StringBuilder(RtfText.Length + 200)
        Dim iCurrentPosition As Integer = 0
        Dim iTotalLength As Integer
        iTotalLength = Len(strEnd.Text)
        ' The -1 only seeds the colour comparison. sFontName starts as Nothing, which compares
        ' unequal to any font name, so the first character always opens a span.
        iColor = -1

        Dim stackTags As New ArrayList
        Dim stackPush As New ArrayList
        Dim stackPop As New ArrayList

        ' The loop also visits the position just past the last character. There the selection is
        ' empty, so pending formatting changes are still processed but no character is written.
        For iPos = iCurrentPosition To iTotalLength
            strEnd.SelectionStart = iPos
            strEnd.SelectionLength = 1
            ' opening tags as needed
            If iAlign <> strEnd.SelectionAlignment Then
                iAlign = strEnd.SelectionAlignment
                Select Case strEnd.SelectionAlignment
                    Case Left
                        PushHTMLElement(strHTML, stackTags, stackPush, stackPop, "p", "<p align=""left"">", "</p>")
                    Case Right
                        PushHTMLElement(strHTML, stackTags, stackPush, stackPop, "p", "<p align=""right"">", "</p>")
                    Case Center
                        PushHTMLElement(strHTML, stackTags, stackPush, stackPop, "p", "<p align=""center"">", "</p>")
                End Select
            End If
            ' Each flag is remembered so that only transitions produce markup. Turning bold on
            ' pushes b; turning it off pops b even when other elements were opened after it.
            If B <> strEnd.SelectionFont.Bold Then
                B = strEnd.SelectionFont.Bold
                If B Then
                    PushHTMLElement(strHTML, stackTags, stackPush, stackPop, "b", "<b>", "</b>")
                Else
                    PopHTMLElement(strHTML, stackTags, stackPush, stackPop, "b")
                End If
            End If
            If u <> strEnd.SelectionFont.Underline Then
                u = strEnd.SelectionFont.Underline
                If u Then
                    PushHTMLElement(strHTML, stackTags, stackPush, stackPop, "u", "<u>", "</u>")
                Else
                    PopHTMLElement(strHTML, stackTags, stackPush, stackPop, "u")
                End If
            End If
            If i <> strEnd.SelectionFont.Italic Then
                i = strEnd.SelectionFont.Italic
                If i Then
                    PushHTMLElement(strHTML, stackTags, stackPush, stackPop, "i", "<i>", "</i>")
                Else
                    PopHTMLElement(strHTML, stackTags, stackPush, stackPop, "i")
                End If
            End If
            If s <> strEnd.SelectionFont.Strikeout Then
                s = strEnd.SelectionFont.Strikeout
                If s Then
                    PushHTMLElement(strHTML, stackTags, stackPush, stackPop, "s", "<s>", "</s>")
                Else
                    PopHTMLElement(strHTML, stackTags, stackPush, stackPop, "s")
                End If
            End If
            ' A change in either font or colour pushes span again. Once a span is open,
            ' PushHTMLElement replaces it in place rather than nesting a new one.
            If sFontName <> strEnd.SelectionFont.Name OrElse iColor <> strEnd.SelectionColor.ToArgb Then
                sFontName = strEnd.SelectionFont.Name
                iColor = strEnd.SelectionColor.ToArgb
                With strEnd.SelectionColor
                    If .IsNamedColor Then
                        sColorValue = .Name
                    Else
                        ' Unnamed colours become lowercase #rrggbb, e.g. R=255, G=128, B=0 gives
                        ' #ff8000.
                        sColorValue = "#" & .R.ToString("x2") & .G.ToString("x2") & .B.ToString("x2")
                    End If
                End With
                PushHTMLElement(strHTML, stackTags, stackPush, stackPop, "span", "<span style=""font-face:" & sFontName & "; color:" & sColorValue & ";"">", "</span>")
            End If
            ' Line feeds become <br /> plus a real line break in the output; every other character
            ' is handed to HtmlHelper.AppendHTMLEntity.
            If strEnd.SelectedText.Length = 1 Then
                sSelText = strEnd.SelectedText.Chars(0)
                If sSelText = ControlChars.Lf Then
                    strHTML.AppendLine("<br />")
                Else
                    Tools.HtmlHelper.AppendHTMLEntity(sSelText, strHTML)
                End If
            End If
        Next
        FlushHTMLElement(strHTML, stackTags, stackPush, stackPop)
        Return strHTML.ToString
    End Function

    ''' <summary>
    ''' Chooses the conversion by content. Text starting exactly with {\rtf (case-sensitive, with no
    ''' leading whitespace allowed, unlike IsRtf) goes through RTFToText. Text that
    ''' FormattedTextConverter.IsBw2Html accepts goes through its Html2Text. Anything else is
    ''' returned unchanged.
    ''' </summary>
    Public Shared Function ToText(ByVal txt As String) As String
        If txt.StartsWith("{\rtf") Then
            Return RTFToText(txt)
        ElseIf Tools.FormattedTextConverter.IsBw2Html(txt) Then
            Return Tools.FormattedTextConverter.Html2Text(txt)
        Else
            Return txt
        End If
    End Function

    ''' <summary>
    ''' Lets a RichTextBox parse the RTF and produce its plain text. Nothing is treated as empty,
    ''' and a line break is appended so the result ends with one. The control is disposed in Finally
    ''' even when the Rtf setter throws on malformed input.
    ''' </summary>
    Public Shared Function RTFToText(ByVal RtfText As String) As String
        Dim RichTextBox As New System.Windows.Forms.RichTextBox
        Try
            RichTextBox.Rtf = If(RtfText, "")
            RichTextBox.AppendText(vbCrLf)
            Return RichTextBox.Text
        Finally
            RichTextBox.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Replaces every occurrence of each key with its value inside the control, so the formatting
    ''' around a match is kept. Input beginning with {\rtf1 is loaded as RTF and anything else as
    ''' plain text; either way the result is RTF. Pairs are applied in the dictionary's enumeration
    ''' order, so text inserted by one pair can be matched by a later key.
    ''' </summary>
    Public Shared Function ReplaceTextInRTF(ByVal RTFText As String, ByVal findreplace As IDictionary(Of String, String)) As String
        If RTFText = "" Then Return ""
        Dim RichTextBox As New System.Windows.Forms.RichTextBox
        Try
            If RTFText.StartsWith("{\rtf1") Then
                RichTextBox.Rtf = If(RTFText, "")
            Else
                RichTextBox.Text = If(RTFText, "")
            End If
            For Each findreplacepair In findreplace
                Dim pos As Integer = RichTextBox.Find(findreplacepair.Key)
                Do While pos >= 0
                    ' Find selects the match, so assigning SelectedText overwrites exactly the
                    ' matched text.
                    RichTextBox.SelectedText = findreplacepair.Value
                    ' The next search starts after the inserted value, so a value that contains
                    ' its own key is not matched again. Example: key {name} found at 10 and
                    ' replaced by Ann resumes the search at 13.
                    pos = RichTextBox.Find(findreplacepair.Key, pos + findreplacepair.Value.Length, System.Windows.Forms.RichTextBoxFinds.None)
                Loop
            Next
            Return RichTextBox.Rtf
        Finally
            RichTextBox.Dispose()
            RichTextBox = Nothing
        End Try
    End Function

    Public Shared Function TextToByteArray(ByVal s As String) As Byte()
        Return OblaTec.BW2Global.BinaryConverter.TextToByteArray(s)
    End Function

    Public Shared Function ByteArrayToText(ByVal b As Byte()) As String
        Return OblaTec.BW2Global.BinaryConverter.ByteArrayToText(b)
    End Function

    ''' <summary>
    ''' Empty text (including Nothing) and "0" are False and "1" is True, without any conversion.
    ''' Anything else goes through the VB Boolean conversion, which accepts True/False text and
    ''' numbers. def is returned when that conversion throws, e.g. for "yes".
    ''' </summary>
    Public Shared Function ToBoolean(ByVal s As String, Optional ByVal def As Boolean = False) As Boolean
        If s = "" OrElse s = "0" Then Return False
        If s = "1" Then Return True
        Try
            Return CType(s, Boolean)
        Catch ex As Exception
            Return def
        End Try

    End Function

    ''' <summary>
    ''' Evaluates one comparison and returns "1" for true, "0" for false, or "" when the text cannot
    ''' be judged. One pair of outer parentheses is stripped, and empty, "1" and "0" are returned as
    ''' they are. Operators are tried in a fixed order, and the first one found splits the text into
    ''' two operands.
    ''' </summary>
    Public Shared Function EvalCondition(ByVal s As String) As String
        ' Space, tab, CR and LF are the characters trimmed around the expression; Static keeps a
        ' single copy across calls.
        Static WhiteSpace As String = " " & vbTab & vbCr & vbLf

        Dim i As Integer

        If s.StartsWith("(") AndAlso s.EndsWith(")") Then
            s = s.Substring(1, s.Length - 2).Trim(WhiteSpace.ToCharArray)
        End If
        Dim ts As String = s.Trim(WhiteSpace.ToCharArray)
        If ts = "" Then Return ts
        If ts = "1" Then Return ts
        If ts = "0" Then Return ts

        ' >= and <= must be tested before =, > and <, otherwise "a>=b" would be split at the = or
        ' the >. For the same reason <> comes before > and <. Both sides are trimmed and
        ' lowercased, then compared as decimals when both parse in the invariant culture, else as
        ' strings. Example: "(5 >= 10)" gives a=5, b=10 and returns "0".
        i = s.IndexOf(">=")
        If i > -1 Then
            Dim x As String = Trim(s.Substring(0, i).ToLower(CultureInfo.InvariantCulture))
            Dim y As String = Trim(s.Substring(i + 2).ToLower(CultureInfo.InvariantCulture))
            Dim a As Decimal
            Dim b As Decimal
            If Decimal.TryParse(x, Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, a) AndAlso Decimal.TryParse(y, Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, b) Then
                If a >= b Then
                    Return "1"
                Else
                    Return "0"
                End If
            End If
            ' Non-numeric operands fall back to string comparison of the lowercased texts.
            ' Example: "10 >= 9x" compares the two texts and returns "0", because "1" sorts before
            ' "9".
            If x >= y Then
                Return "1"
            Else
                Return "0"
            End If
        End If
        i = s.IndexOf("<=")
        If i > -1 Then
            Dim x As String = Trim(s.Substring(0, i).ToLower(CultureInfo.InvariantCulture))
            Dim y As String = Trim(s.Substring(i + 2).ToLower(CultureInfo.InvariantCulture))
            Dim a As Decimal
            Dim b As Decimal
            If Decimal.TryParse(x, Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, a) AndAlso Decimal.TryParse(y, Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, b) Then
                If a <= b Then
                    Return "1"
                Else
                    Return "0"
                End If
            End If
            If x <= y Then
                Return "1"
            Else
                Return "0"
            End If
        End If


        ' Equality first maps true/false to 1/0 and compares case-insensitively, so "True = 1"
        ' gives "1". A null side matches only an empty or "0" other side. Numbers compare by
        ' value, so "1.0 = 1" gives "1". Any other unequal pair returns "" rather than "0".
        i = s.IndexOf("=")
        If i > -1 Then
            Dim x As String = Trim(s.Substring(0, i).ToLower(CultureInfo.InvariantCulture))
            Dim y As String = Trim(s.Substring(i + 1).ToLower(CultureInfo.InvariantCulture))
            If x = "true" Then x = "1"
            If x = "false" Then x = "0"
            If y = "true" Then y = "1"
            If y = "false" Then y = "0"
            If String.Equals(x, y, StringComparison.InvariantCultureIgnoreCase) Then Return "1" ' 2018-03-09 New centralized TextEval
            If x = "null" OrElse x = "false" Then
                If y = "" OrElse y = "0" Then
                    Return "1"
                Else
                    Return "0"
                End If
            ElseIf y = "null" OrElse y = "false" Then
                If x = "" OrElse x = "0" Then
                    Return "1"
                Else
                    Return "0"
                End If
            End If
            Dim a As Decimal
            Dim b As Decimal
            If Decimal.TryParse(x, Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, a) AndAlso Decimal.TryParse(y, Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, b) Then
                If a = b Then
                    Return "1"
                Else
                    Return "0"
                End If
            End If  ' End - New centralized TextEval
            Return ""
        End If

        ' Inequality mirrors equality. Numbers compare by value, and null against an empty or "0"
        ' side returns "0". Otherwise differing text, ignoring case, gives "1" and identical text
        ' gives "".
        i = s.IndexOf("<>")
        If i > -1 Then
            Dim x As String = Trim(s.Substring(0, i).ToLower(CultureInfo.InvariantCulture))
            Dim y As String = Trim(s.Substring(i + 2).ToLower(CultureInfo.InvariantCulture))
            If x = "true" Then x = "1"
            If x = "false" Then x = "0"
            If y = "true" Then y = "1"
            If y = "false" Then y = "0"
            Dim a As Decimal
            Dim b As Decimal
            If Decimal.TryParse(x, Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, a) AndAlso Decimal.TryParse(y, Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, b) Then
                If a <> b Then
                    Return "1"
                Else
                    Return "0"
                End If
            End If

            If x = "null" AndAlso (y = "" OrElse y = "0") Then
                Return "0"
            End If
            If y = "null" AndAlso (x = "" OrElse x = "0") Then
                Return "0"
            End If
            If Not x.Equals(y, StringComparison.InvariantCultureIgnoreCase) Then
                Return "1"
            Else
                Return ""
            End If
        End If

        ' > and < are reached only when no other operator was found; they use the same
        ' decimal-then-string rule as >= and <=.
        i = s.IndexOf(">")
        If i > -1 Then
            Dim x As String = Trim(s.Substring(0, i).ToLower(CultureInfo.InvariantCulture))
            Dim y As String = Trim(s.Substring(i + 1).ToLower(CultureInfo.InvariantCulture))
            Dim a As Decimal
            Dim b As Decimal
            If Decimal.TryParse(x, Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, a) AndAlso Decimal.TryParse(y, Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, b) Then
                If a > b Then
                    Return "1"
                Else
                    Return "0"
                End If
            End If
            If x > y Then
                Return "1"
            Else
                Return "0"
            End If
        End If
        i = s.IndexOf("<")
        If i > -1 Then
            Dim x As String = Trim(s.Substring(0, i).ToLower(CultureInfo.InvariantCulture))
            Dim y As String = Trim(s.Substring(i + 1).ToLower(CultureInfo.InvariantCulture))
            Dim a As Decimal
            Dim b As Decimal
            If Decimal.TryParse(x, Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, a) AndAlso Decimal.TryParse(y, Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, b) Then
                If a < b Then
                    Return "1"
                Else
                    Return "0"
                End If
            End If
            If x < y Then
                Return "1"
            Else
                Return "0"
            End If
        End If
        ' Text without any operator, such as a bare word, yields "", which EvalBool reads as
        ' false.
        Return ""
    End Function

    ''' <summary>
    ''' Evaluates each side with EvalCondition and then EvalBool. OrElse skips the second side once
    ''' the first is true. The result is "1" or "", never "0".
    ''' </summary>
    Public Shared Function EvalOr(ByVal x As String, ByVal y As String) As String
        If (EvalBool(EvalCondition(x)) OrElse EvalBool(EvalCondition(y))) Then
            Return "1"
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Example: EvalAnd("a=A", "3&gt;5") evaluates the first side to "1" and the second to "0", so
    ''' the result is "".
    ''' </summary>
    Public Shared Function EvalAnd(ByVal x As String, ByVal y As String) As String
        If EvalBool(EvalCondition(x)) AndAlso EvalBool(EvalCondition(y)) Then
            Return "1"
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Reads a result of EvalCondition: "" and "0" are false and "1" is true. Text that the Boolean
    ''' conversion rejects counts as true, because ToBoolean receives True as its default.
    ''' </summary>
    Public Shared Function EvalBool(ByVal val As String) As Boolean
        Return ToBoolean(val, True)
    End Function

    ''' <summary>
    ''' Picks sThen or sElse by judging cond exactly as EvalAnd judges one operand.
    ''' </summary>
    Public Shared Function EvalIf(ByVal cond As String, ByVal sThen As String, ByVal sElse As String) As String
        If EvalBool(EvalCondition(cond)) Then
            Return sThen
        Else
            Return sElse
        End If
    End Function

    ''' <summary>
    ''' Parses name=value pairs from one string, after first normalising curly double quotes to
    ''' straight ones. The text is split at every =, so each part holds the previous pair's value
    ''' followed by the next key. The key is whatever remains of a part once its value is cut off.
    ''' </summary>
    Public Shared Function ParseAttributeString(ByVal s As String) As Specialized.StringDictionary
        s = Replace(s, ChrW(8220), """")
        s = Replace(s, ChrW(8221), """")
        s = Replace(s, ChrW(8222), """")
        Dim parts As String() = Split(s, "=")
        Dim key As String = Nothing
        Dim value As String
        Dim EndQuote As Integer
        Dim Result As New Specialized.StringDictionary
        ' Example: a="1" b=2 c="3" splits into a | "1" b | 2 c | "3". The quoted 1 is stored for a
        ' and b becomes the key. "2 c" is cut at its last space, storing 2 for b with c as the
        ' next key. Finally 3 is stored for c.
        For i As Integer = 0 To parts.GetUpperBound(0)
            Dim CurPart As String = parts(i).Trim
            ' Trailing colons are dropped, so key:= reads the same as key=.
            CurPart = CurPart.TrimEnd(":".ToCharArray)
            If key <> "" AndAlso CurPart.StartsWith("""") Then
                ' The last quote in the part is searched for, so a value may contain inner quotes.
                ' Text after the closing quote, minus leading spaces, becomes the next key.
                EndQuote = CurPart.Substring(1).LastIndexOf(""""c)
                If EndQuote > 0 Then
                    value = CurPart.Substring(1, EndQuote)
                    CurPart = CurPart.Substring(EndQuote + 2).TrimStart
                    Result.Add(key, value)
                Else
                    ' This branch is taken when no closing quote follows at least one character,
                    ' which is also the case for an empty "" value. The part is glued to the
                    ' following one with the = that Split removed, and the joined text is examined
                    ' in the next round.
                    If i < parts.GetUpperBound(0) Then
                        parts(i + 1) = parts(i) & "=" & parts(i + 1)
                    End If
                End If
            ElseIf key <> "" AndAlso CurPart.LastIndexOf(" "c) >= 0 Then
                Dim keyEnd As Integer = CurPart.LastIndexOf(" "c)
                If keyEnd >= 0 Then
                    value = CurPart.Substring(0, keyEnd)
                    CurPart = CurPart.Substring(keyEnd + 1).TrimStart
                    Result.Add(key, value)
                End If
            ElseIf i > 0 AndAlso key <> "" AndAlso i < parts.GetUpperBound(0) Then
                value = ""
                Result.Add(key, value)
            End If
            key = CurPart
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Normalises a phone number for searching. Spaces, plus signs and dashes are removed, leading
    ''' zeros are trimmed, and the first bracketed group is removed before the text goes through
    ''' Tools.StringFunctions.Reverse. Example: +49 (0)30-123 becomes 4930123 before that call. Each
    ''' empty check returns "" early.
    ''' </summary>
    Public Shared Function PhoneNumberToSearchableString(ByVal num As String) As String
        If num = "" Then Return ""
        num = Replace(num, " ", "")
        If num = "" Then Return ""
        num = Replace(num, "+", "")
        If num = "" Then Return ""
        num = Replace(num, "-", "")
        If num = "" Then Return ""
        num = num.TrimStart("0"c)
        If num = "" Then Return ""
        ' Only the first ( and the first ) after it are handled; without a closing bracket the
        ' text is left as is.
        Dim tp As Integer = num.IndexOf("("c)
        If tp >= 0 Then
            Dim tp2 As Integer = num.IndexOf(")"c, tp)
            If tp2 >= 0 Then
                num = num.Remove(tp, (tp2 - tp) + 1)
            End If
        End If
        Return Tools.StringFunctions.Reverse(num)
    End Function


    ''' <summary>
    ''' Builds a dialable number. Anything before the first + is discarded, every + becomes
    ''' InternationalPrefix, spaces and dashes are removed, OutGoingPrefix is put in front, and the
    ''' first bracketed group is removed. Example with OutGoingPrefix 0 and InternationalPrefix 00:
    ''' Tel +49 (0)30-12 becomes 000493012.
    ''' </summary>
    Public Shared Function PhoneNumberToCallableNumber(ByVal num As String, ByVal OutGoingPrefix As String, ByVal InternationalPrefix As String) As String
        If num = "" Then Return ""
        num = Replace(num, " ", "")
        If num = "" Then Return ""
        ' InStr is 1-based, so a + at the very start (InStr = 1) keeps the whole text.
        If InStr(num, "+") > 1 Then num = Right(num, Len(num) - InStr(num, "+") + 1)
        num = Replace(num, "+", InternationalPrefix)
        If num = "" Then Return ""
        num = Replace(num, "-", "")
        If num = "" Then Return ""
        num = OutGoingPrefix & num
        Dim tp As Integer = num.IndexOf("("c)
        If tp >= 0 Then
            Dim tp2 As Integer = num.IndexOf(")"c, tp)
            If tp2 >= 0 Then
                num = num.Remove(tp, (tp2 - tp) + 1)
            End If
        End If
        Return num
    End Function

    ''' <summary>
    ''' Maps common accented Latin letters to their base letter in either case, e.g. é to e and É to
    ''' E. Any other character, ß for example, is returned unchanged.
    ''' </summary>
    Public Shared Function CleanChar(ByVal c As Char) As Char
        ' The lowercase entries hold one-letter strings, which the CType on lookup turns into
        ' Char. The uppercase entries are stored as Char.
        If m_EncodingMap Is Nothing Then
            Dim mapfrom As New Hashtable
            mapfrom("ë"c) = "e"
            mapfrom("é"c) = "e"
            mapfrom("è"c) = "e"
            mapfrom("ê"c) = "e"
            mapfrom("ä"c) = "a"
            mapfrom("á"c) = "a"
            mapfrom("à"c) = "a"
            mapfrom("â"c) = "a"
            mapfrom("ã"c) = "a"
            mapfrom("ö"c) = "o"
            mapfrom("ó"c) = "o"
            mapfrom("ò"c) = "o"
            mapfrom("ô"c) = "o"
            mapfrom("õ"c) = "o"
            mapfrom("ü"c) = "u"
            mapfrom("ú"c) = "u"
            mapfrom("ù"c) = "u"
            mapfrom("û"c) = "u"
            mapfrom("ñ"c) = "n"
            mapfrom("í"c) = "i"
            mapfrom("ì"c) = "i"
            mapfrom("î"c) = "i"
            mapfrom("ï"c) = "i"
            mapfrom("ç"c) = "c"

            m_EncodingMap = New Hashtable
            ' Each lowercase pair also yields an uppercase pair from Char.ToUpper of both key and
            ' value, so the table covers both cases without listing them twice.
            For Each entry As DictionaryEntry In mapfrom
                m_EncodingMap(entry.Key) = entry.Value
                m_EncodingMap(Char.ToUpper(CType(entry.Key, Char))) = Char.ToUpper(CType(entry.Value, Char))
            Next
        End If
        If m_EncodingMap.ContainsKey(c) Then
            Return CType(m_EncodingMap(c), Char)
        Else
            Return c
        End If
    End Function

    ''' <summary>
    ''' Applies CleanChar to each character; a Nothing string throws on s.Length.
    ''' </summary>
    Public Shared Function CleanText(ByVal s As String) As String
        Dim Result As New Text.StringBuilder(s.Length)
        For i As Integer = 0 To s.Length - 1
            Result.Append(CleanChar(s.Chars(i)))
        Next
        Return Result.ToString
    End Function


    ''' <summary>
    ''' Turns free search text into a boolean search condition of quoted terms joined by OR, AND and
    ''' AND NOT, with single quotes doubled for use inside a SQL string literal. errorMsg is
    ''' assigned only when a term is too short or no positive term exists; otherwise it keeps the
    ''' caller's value.
    ''' </summary>
    Public Shared Function GetFullTextQueryForContains(ByRef text As String, ByRef errorMsg As String, Optional ByVal MatchAnyExpression As Boolean = True, Optional ByVal silent As Boolean = False) As String
        Dim [Operator] As String = " AND "
        If MatchAnyExpression Then [Operator] = " OR "
        Dim ORList As Boolean = [Operator] = " AND "
        Dim parts As String
        parts = text
        ' Padding with spaces lets the words and/or be matched at either end of the text as well.
        parts = " " & Replace(Trim(parts), "  ", " ") & " "
        parts = Replace(parts, " and ", "", , , CompareMethod.Text)
        parts = Replace(parts, " or ", "", , , CompareMethod.Text) ' Exclude these words
        Dim segments As String() = Split(Trim(parts), " ")
        Dim ORParts(segments.Length - 1) As String
        Dim nOR As Integer = 0
        Dim ANDParts(segments.Length - 1) As String
        Dim nAND As Integer = 0

        For i As Integer = 0 To segments.GetUpperBound(0)
            parts = CStr(segments(i))
            Dim addNOT As Boolean = False
            ' When MatchAnyExpression is True the operator is OR, so ORList is False and plain
            ' words go to the OR list. When it is False, plain words are required and go to the
            ' AND list. A - prefix makes a NOT term and a + prefix a required term; both land in
            ' the AND list.
            Dim addOR As Boolean = ORList
            If parts.StartsWith("-") Then
                addNOT = True
                addOR = False
                parts = parts.Substring(1)
            End If
            If parts.StartsWith("+") Then
                If Not addNOT Then addOR = True
                parts = parts.Substring(1)
            End If
            If parts.StartsWith("""") AndAlso parts.EndsWith("""") Then
                parts = parts.Substring(1, parts.Length - 2)
            End If
            ' A term needs at least two characters besides trailing asterisks; shorter ones are
            ' dropped and only set errorMsg. Kept terms are wrapped in double quotes with inner
            ' quotes doubled.
            If parts.TrimEnd("*"c).Length > 1 Then
                parts = """" & Replace(parts, """", """""") & """"
                If addNOT Then parts = "NOT " & parts
                If addOR OrElse addNOT Then
                    ANDParts(nAND) = parts
                    nAND = nAND + 1
                Else
                    ORParts(nOR) = parts
                    nOR = nOR + 1
                End If
            Else
                errorMsg = "FullTextSearchWordTooShort" ' 2016-04-01 New
            End If
        Next
        ' ReDim to nOR - 1 gives an empty array when no term of that kind was found.
        ReDim Preserve ORParts(nOR - 1)
        ReDim Preserve ANDParts(nAND - 1)
        ' Example in the default OR mode: apple -pie +tart gives ORParts "apple" and ANDParts NOT
        ' "pie", "tart", producing (("apple") AND NOT "pie" AND "tart").
        If nOR + nAND > 0 Then
            parts = ""
            If nOR > 0 Then parts = "(" & Join(ORParts, " OR ") & ")"
            If nAND > 0 Then
                If parts <> "" Then parts = parts & " AND "
                ' The condition must not begin with NOT. When only AND terms exist, a non-NOT term
                ' is swapped to the front; if every term is a NOT, the search is refused.
                If ANDParts(0).StartsWith("NOT ") AndAlso nOR = 0 Then
                    Dim ok As Boolean = False
                    For i As Integer = 1 To nAND - 1
                        If Not ANDParts(i).StartsWith("NOT ") Then
                            Dim tmp As String = ANDParts(i)
                            ANDParts(i) = ANDParts(0)
                            ANDParts(0) = tmp
                            ok = True
                        End If
                    Next
                    If Not ok Then
                        errorMsg = "You cannot search only by excluding expressions."
                        ' Requiring and excluding the same term gives a condition that can never
                        ' be true, and errorMsg tells the caller why.
                        parts = "(""ABCDEFZYX"" AND NOT ""ABCDEFZYX"")"
                        Return Replace(parts, "'", "''") ' don't match anything
                    End If
                End If
                parts = parts & Join(ANDParts, " AND ")
            End If
            parts = "(" & parts & ")"
        Else
            parts = "(""ABCDEFZYX"" AND NOT ""ABCDEFZYX"")" ' don't match anything
            ' With silent set, input with no usable terms returns "" instead of the never-true
            ' condition.
            If silent Then Return "" ' 2016-11-01 New
        End If
        Return Replace(parts, "'", "''")
    End Function

    ''' <summary>
    ''' Escapes text for a SQL LIKE pattern. Leading slashes and backslashes are stripped, single
    ''' quotes are doubled, and [, % and _ are wrapped in brackets so they match literally. [ must
    ''' be escaped first, otherwise the brackets added for % and _ would be escaped again. Example:
    ''' 50%_off becomes '50[%][_]off'.
    ''' </summary>
    Public Shared Function EscapeSqlLIKE(ByVal Text As String, Optional ByVal AddQuotes As Boolean = True, Optional ByVal ReplaceWildCards As Boolean = False, Optional ByVal DefaultIsMatchAnywhere As Boolean = False) As String
        Try
            Text = If(Text, "")
            Text = Text.TrimStart("/\".ToCharArray)
            Text = Replace(Text, "'", "''")
            Text = Replace(Text, "[", "[[]")
            Text = Replace(Text, "%", "[%]")
            Text = Replace(Text, "_", "[_]")
            ' The wildcards * and ? are converted after escaping so they stay active. With
            ' DefaultIsMatchAnywhere, text containing neither gets * at each end, e.g. abc becomes
            ' %abc%.
            If ReplaceWildCards Then
                If DefaultIsMatchAnywhere AndAlso Text.IndexOf("*") < 0 AndAlso Text.IndexOf("?") < 0 Then
                    Text = "*" & Text & "*"
                End If
                Text = Replace(Replace(Text, "*", "%"), "?", "_")
            End If
        Catch
            ' If escaping throws, a fresh GUID string becomes the pattern, so the caller still
            ' gets a well-formed value.
            Text = System.Guid.NewGuid.ToString
        End Try
        If AddQuotes Then
            Return "'" & Text & "'"
        Else
            Return Text
        End If
    End Function

    ''' <summary>
    ''' Maps 0-9 to '0'-'9' and 10 upward to lowercase letters, e.g. 11 gives 'b'.
    ''' </summary>
    Private Shared Function HexChar(ByVal b As Integer) As Char
        If b >= 10 Then
            Return Chr(97 + b - 10)
        Else
            Return Chr(48 + b)
        End If
    End Function

    ''' <summary>
    ''' Commas, CRLF and LF all act as separators. CRLF is replaced before LF so each line break
    ''' counts once. Empty items are kept, e.g. a,,b gives a, an empty item, and b.
    ''' </summary>
    Public Shared Function SplitList(ByVal s As String) As String()
        Return Split(Replace(Replace(Replace(s, ",", ";"), vbCrLf, ";"), vbLf, ";"), ";")
    End Function

    ''' <summary>
    ''' Encodes the UTF-8 bytes of the text; Nothing stays Nothing and empty stays empty. Example:
    ''' Hi gives SGk=.
    ''' </summary>
    Public Shared Function Base64Encode(ByVal SourceText As String) As String
        If IsNothing(SourceText) Then Return Nothing
        If SourceText.Length = 0 Then Return ""
        Return Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(SourceText))
    End Function

    ''' <summary>
    ''' Each removal shifts the rest of the text left, so the search resumes at the same start
    ''' index. A comment without --&gt; removes everything from its start to the end.
    ''' </summary>
    Public Shared Function RemoveHTMLComments(ByVal s As String) As String
        If s = "" Then Return s
        Dim start As Integer = 0
        While True
            start = s.IndexOf("<!--", start)
            If start < 0 Then
                Exit While
            End If
            Dim [end] As Integer = s.IndexOf("-->", start)
            If [end] < 0 Then
                s = s.Substring(0, start)
                Exit While
            End If
            s = s.Remove(start, [end] + 3 - start)
        End While
        Return s
    End Function

    ''' <summary>
    ''' Converts an HTML fragment to text in stages. Source line breaks are dropped, and &lt;br&gt;
    ''' and &lt;/p&gt; (exact forms, any case) become CRLF. Then &amp;nbsp; becomes a space, every
    ''' tag is deleted, whitespace at the start of each line is removed, and entities are decoded.
    ''' Because s is ByRef, the caller's variable ends up holding the text before entity decoding.
    ''' </summary>
    Private Shared Function RemoveHTMLTagsInner(ByRef s As String) As String
        If String.IsNullOrEmpty(s) Then Return s

        Dim sb As New Text.StringBuilder
        ' remove crlfs
        For i As Integer = 0 To s.Length - 1
            If s.Chars(i) <> ControlChars.Lf AndAlso s.Chars(i) <> ControlChars.Cr Then
                sb.Append(s.Chars(i))
            End If
        Next
        s = sb.ToString
        ' convert <br> and other new lines to crlf
        s = Replace(s, "<br>", Chr(13) & Chr(10), , , CompareMethod.Text)
        s = Replace(s, "</p>", Chr(13) & Chr(10), , , CompareMethod.Text)
        ' change nbsp to normal space
        s = Replace(s, "&nbsp;", " ")
        ' finally, remove all the tags
        If String.IsNullOrEmpty(s) Then Return s
        s = Regex.Replace(s, "<[^>]*>", "", RegexOptions.Multiline)
        ' RIGHT TRIM each line, but keep the line
        sb = New Text.StringBuilder()
        ' The loop drops whitespace that begins the text or follows a CRLF. A CRLF inside such a
        ' run is written back as a space plus CRLF, so blank lines survive. Example: a CRLF space
        ' CRLF space b becomes a CRLF space CRLF b.
        Dim start As Integer = 0
        Dim [end] As Integer = 0
        While True
            If [end] < s.Length AndAlso Char.IsWhiteSpace(s.Chars([end])) Then
                sb.Append(s, start, [end] - start)
                While [end] < s.Length AndAlso Char.IsWhiteSpace(s.Chars([end]))
                    If [end] = s.IndexOf(vbCrLf, [end]) Then
                        sb.Append(" " & vbCrLf)
                    End If
                    [end] += 1
                End While
                start = [end]
            End If
            [end] = s.IndexOf(vbCrLf, [end])
            ' With no further line break, the remainder is copied and the loop ends; this is the
            ' loop's only exit.
            If [end] < 0 Then
                sb.Append(s, start, s.Length - start)
                Exit While
            End If
            [end] += 2
            If [end] < s.Length Then
                If Char.IsWhiteSpace(s.Chars([end])) Then
                    sb.Append(s, start, [end] - start)
                    While [end] < s.Length AndAlso Char.IsWhiteSpace(s.Chars([end]))
                        If [end] = s.IndexOf(vbCrLf, [end]) Then
                            sb.Append(" " & vbCrLf)
                        End If
                        [end] += 1
                    End While
                    start = [end]
                End If
            End If
        End While
        s = sb.ToString
        If String.IsNullOrEmpty(s) Then Return s
        ' "&;" is turned into "&amp;;" so it decodes back to "&;".
        Return System.Web.HttpUtility.HtmlDecode(Replace(s, "&;", "&amp;;"))
    End Function

    ''' <summary>
    ''' Leading whitespace is skipped, then {\rtf must appear exactly at that point, ignoring case.
    ''' </summary>
    Public Shared Function IsRtf(ByVal s As String) As Boolean
        If s Is Nothing Then Return False
        Dim start As Integer = 0
        While start < s.Length AndAlso Char.IsWhiteSpace(s.Chars(start))
            start = start + 1
        End While
        If s.IndexOf("{\rtf", start, StringComparison.InvariantCultureIgnoreCase) = start Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Uses the same leading-whitespace rule as IsRtf. Only &lt;html, &lt;!doctype or a bare
    ''' &lt;div&gt; at the start count, so &lt;div class=...&gt; does not.
    ''' </summary>
    Public Shared Function IsHtml(ByVal s As String) As Boolean
        If s Is Nothing Then Return False
        Dim start As Integer = 0
        While start < s.Length AndAlso Char.IsWhiteSpace(s.Chars(start))
            start = start + 1
        End While
        If s.IndexOf("<html", start, StringComparison.InvariantCultureIgnoreCase) = start Then
            Return True
        End If
        If s.IndexOf("<!doctype", start, StringComparison.InvariantCultureIgnoreCase) = start Then
            Return True
        End If
        If s.IndexOf("<div>", start, StringComparison.InvariantCultureIgnoreCase) = start Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Comments are removed first, so tags inside them cannot match the later patterns. The head
    ''' pattern is greedy and takes everything from the first &lt;head to the last closing head tag.
    ''' The style and script patterns are lazy, so each block is removed on its own and text between
    ''' blocks survives.
    ''' </summary>
    Public Shared Function ExtractTextFromHTML(ByVal s As String) As String
        If String.IsNullOrEmpty(s) Then Return s
        s = RemoveHTMLComments(s)
        s = Regex.Replace(s, "<head.*</\s*head\s*>", "", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
        s = Regex.Replace(s, "<style.*?</\s*style\s*>", "", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
        s = Regex.Replace(s, "<script.*?</\s*script\s*>", "", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
        Return TrimCRLFs(RemoveHTMLTagsInner(s))
    End Function
    ''' <summary>
    ''' Works like ExtractTextFromHTML but keeps only the body, from the last &lt;body to the first
    ''' &lt;/body&gt; after it. The body tags themselves are kept here and stripped later by tag
    ''' removal. Without both markers the whole text is used, and an empty result after tag removal
    ''' returns "".
    ''' </summary>
    Public Shared Function ExtractTextFromHTMLBody(ByVal s As String) As String
        If String.IsNullOrEmpty(s) Then Return s
        ' See if there is a body tag
        s = RemoveHTMLComments(s)
        Dim HtmlStart As Integer = s.LastIndexOf("<body", StringComparison.InvariantCultureIgnoreCase)
        If HtmlStart >= 0 Then
            Dim HtmlEnd As Integer = s.IndexOf("</body>", HtmlStart, StringComparison.InvariantCultureIgnoreCase)
            If HtmlEnd >= 0 Then
                s = s.Substring(HtmlStart, HtmlEnd - HtmlStart + "</body>".Length)
            End If
        End If
        s = Regex.Replace(s, "<style.*?</\s*style\s*>", "", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
        s = Regex.Replace(s, "<script.*?</\s*script\s*>", "", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
        s = RemoveHTMLTagsInner(s)
        If String.IsNullOrEmpty(s) Then Return ""
        Return TrimCRLFs(Replace(s, Chr(&HA0), ""))
    End Function

    ''' <summary>
    ''' Strips only CR and LF from both ends; spaces are kept. The original instance is returned
    ''' when nothing was stripped, and "" when the text is only line breaks. Example: CRLF abc CRLF
    ''' gives abc.
    ''' </summary>
    Public Shared Function TrimCRLFs(ByVal s As String) As String
        If String.IsNullOrEmpty(s) Then Return s
        Dim start As Integer = 0
        While start < s.Length AndAlso (s.Chars(start) = ControlChars.Lf OrElse s.Chars(start) = ControlChars.Cr)
            start = start + 1
        End While
        Dim [end] As Integer = s.Length
        While [end] > start AndAlso (s.Chars([end] - 1) = ControlChars.Lf OrElse s.Chars([end] - 1) = ControlChars.Cr)
            [end] = [end] - 1
        End While
        If (start = 0) AndAlso ([end] = s.Length) Then Return s
        If (start = [end]) Then Return String.Empty
        Return s.Substring(start, [end] - start)
    End Function

    ''' <summary>
    ''' DebuggerHidden keeps the debugger from stepping into this method. The MailAddress
    ''' constructor serves as the validator: a FormatException means invalid, while other
    ''' exceptions, such as those for Nothing or empty input, reach the caller.
    ''' </summary>
    <System.Diagnostics.DebuggerHidden()> _
    Public Shared Function ValidateEmailAddress(ByVal emailaddress As String) As Boolean
        Try
            Dim x As New System.Net.Mail.MailAddress(emailaddress)
            Return True
        Catch ex As FormatException
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Splits the list with Tools.EMailIntegration.SplitEmailAddresses, and any exception while
    ''' splitting counts as invalid. An empty list counts as valid; otherwise every address must
    ''' pass ValidateEmailAddress.
    ''' </summary>
    Public Shared Function ValidateEmailAddresses(ByVal emailaddresses As String) As Boolean
        Dim expanded As IEnumerable(Of String)
        Try
            expanded = Tools.EMailIntegration.SplitEmailAddresses(emailaddresses, True)
        Catch ex As Exception
            Return False
        End Try
        If Not expanded.Any Then Return True
        For Each addr In expanded
            If Not ValidateEmailAddress(addr) Then Return False
        Next
        Return True
    End Function

End Class
