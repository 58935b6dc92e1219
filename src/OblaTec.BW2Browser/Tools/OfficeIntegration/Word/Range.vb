' Wraps a late-bound Word range object so the rest of the program can find, replace and insert
' content and set fonts, paragraph formatting and tab stops through typed members. ReplaceText
' drives the search path. It picks a replacement mode from the shape of the text, then gets target
' ranges from FindRangesInner. FindRangesInner walks every document story allowed by the shared
' FindTypes flags and, optionally, text frames in header shapes. RTF and HTML go through InsertRTF
' and InsertHTML on Range wrappers built by FindRanges, while plain text is assigned straight to
' the raw found ranges. The nested sFont, sParagraphFormat, sTabStops and sParagraphs classes hold
' the same range object as their owner and forward each property to it.
Namespace Tools.OfficeIntegration.Word
Public Class Range
    Implements IDisposable
    ''' <summary>
    ''' Late-bound range object that every member and nested helper calls into, so it must stay
    ''' valid until Dispose.
    ''' </summary>
    Private m_Range As Object = Nothing
    Private m_App As Application
    Private m_Portal As OblaTec.BW2Browser.Portal
    Private m_Font As sFont
    Private m_ParagraphFormat As sParagraphFormat
    Private m_Paragraphs As sParagraphs
    Public Enum MovementType
        Move = 0
        Extend = 1
    End Enum
    Public Enum Constants
        Forward = &H3FFFFFFF
        Backward = &HC0000001
    End Enum
    ''' <summary>
    ''' Shared by all instances. When True, ReplaceMultipleParagraphs collapses runs of paragraph
    ''' breaks in replacement text before insertion; left False, replacements keep their blank
    ''' lines.
    ''' </summary>
    Public Shared DeleteMultipleParagraphs As Boolean = False
    ''' <summary>
    ''' The three helpers receive the same range object, so a change made through any of them acts
    ''' on this range. Application.Portal is cached here because InsertHTML needs its TempPath.
    ''' </summary>
    Public Sub New(ByVal Application As Application, ByVal Range As Object)
        m_App = Application
        m_Portal = Application.Portal
        m_Range = Range
        m_Font = New sFont(m_Range)
        m_ParagraphFormat = New sParagraphFormat(m_Range)
        m_Paragraphs = New sParagraphs(m_Range)
    End Sub
    ''' <summary>
    ''' Drops its own references first and then disposes the helpers, each of which clears its own
    ''' copy of the range reference. Errors during teardown are ignored by On Error Resume Next.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        On Error Resume Next
        m_Range = Nothing
        m_App = Nothing
        m_Font.Dispose()
        m_ParagraphFormat.Dispose()
        m_Paragraphs.Dispose()
    End Sub
    ReadOnly Property Paragraphs() As sParagraphs
        Get
            Return m_Paragraphs
        End Get
    End Property
    ReadOnly Property ParagraphFormat() As sParagraphFormat
        Get
            Return m_ParagraphFormat
        End Get
    End Property
    ReadOnly Property TabStops() As sParagraphFormat.sTabStops
        Get
            Return m_ParagraphFormat.TabStops
        End Get
    End Property
    ReadOnly Property Font() As sFont
        Get
            Return m_Font
        End Get
    End Property
    ReadOnly Property Application() As Application
        Get
            Return m_App
        End Get
    End Property
    ReadOnly Property InnerRange() As Object
        Get
            Return m_Range
        End Get
    End Property
    ''' <summary>
    ''' Column settings go to the page setup reached through the range, not to the range text. Width
    ''' and SpaceBetween are written only when positive, so passing 0 keeps the existing values.
    ''' </summary>
    Public Sub Split(ByVal Count As Integer, Optional ByVal EvenlySpaced As Boolean = True, Optional ByVal LineBetween As Boolean = False, Optional ByVal Width As Single = 0, Optional ByVal SpaceBetween As Single = 0)
        With m_Range.PageSetup.TextColumns
            .SetCount(Count)
            .EvenlySpaced = EvenlySpaced
            .LineBetween = LineBetween
            If Width > 0 Then .Width = Width
            If SpaceBetween > 0 Then .Spacing = SpaceBetween
        End With
    End Sub
    ''' <summary>
    ''' Replaces every match of FindText in the stories selected by FindTypes. Text that starts with
    ''' the RTF header is pasted as RTF, text containing an html tag in any case is inserted as
    ''' HTML, and anything else is assigned as plain text. Exceptions go to the portal trace
    ''' together with the document instead of reaching the caller.
    ''' </summary>
    Public Shared Sub ReplaceText(ByVal Document As Document, ByVal FindText As String, ByVal ReplaceText As String)
        Try
            ' Concatenating with an empty string turns a Nothing argument into "", so the
            ' StartsWith and InStr calls below don't fail on null.
            ReplaceText = ReplaceText & ""
            Dim IsRTF As Boolean = ReplaceText.StartsWith("{\rtf1")
            Dim IsHTML As Boolean = InStr(ReplaceText, "<html", CompareMethod.Text) > 0
            ' Runs before the mode is chosen, so both RTF and plain text get the optional
            ' blank-line collapsing.
            ReplaceText = ReplaceMultipleParagraphs(ReplaceText, IsRTF)
            If IsRTF Or IsHTML Then
                ' Each match gets its own Range wrapper, and for RTF every insertion round-trips
                ' through the clipboard.
                For Each Range As Range In Range.FindRanges(Document, FindText)
                    If IsRTF Then
                        Range.InsertRTF(ReplaceText)
                    Else
                        Range.InsertHTML(ReplaceText)
                    End If
                Next
            Else
                ' Plain text skips the Range wrappers and sets Text on the raw found ranges
                ' directly.
                Dim FoundItems As ArrayList = FindRangesInner(Document, FindText)
                If FoundItems.Count > 0 Then
                    ' Line endings are normalized to a lone Cr, then each ¦ becomes CrLf. For
                    ' example, "a" CrLf "b¦c" becomes "a" Cr "b" CrLf "c". This happens once, and
                    ' only when there is at least one match.
                    ReplaceText = Replace(ReplaceText, ControlChars.CrLf, ControlChars.Cr) & ""
                    ReplaceText = Replace(ReplaceText, ControlChars.Lf, ControlChars.Cr) & ""
                    ReplaceText = Replace(ReplaceText, "¦", ControlChars.CrLf) & ""
                    ' Each entry was captured as a duplicate, so assigning Text replaces every
                    ' match independently.
                    For i As Integer = 0 To FoundItems.Count - 1
                        FoundItems(i).Text = ReplaceText
                    Next
                End If
            End If
        Catch ex As Exception
            Document.Application.Portal.Trace.BW2Trace(ex, Document)
        End Try
    End Sub
    ''' <summary>
    ''' Collects non-overlapping matches inside the text frames of shapes in every section's headers
    ''' and adds one duplicate range per match to FoundItems. Shapes are filtered by the Type value
    ''' 17 only.
    ''' </summary>
    Private Shared Sub FindTextFramesInHeaderFooter(ByVal Document As Object, ByVal FoundItems As ArrayList, ByVal FindText As String)
        For Each Section As Object In Document.Sections
            For Each Header As Object In Section.Headers
                For Each Shape As Object In Header.Shapes
                    If Shape.Type = 17 Then
                        With Shape.TextFrame.TextRange
                            Dim Text As String = .Text
                            ' This presence check and the searches below all ignore case.
                            If InStr(Text, FindText, CompareMethod.Text) > 0 Then
                                ' InStr positions are 1-based. Subtracting 1 turns them into
                                ' 0-based offsets, which are then added to the frame range's
                                ' Start.
                                Dim mRange As Object = .Duplicate
                                Dim searchstrlength As Integer = FindText.Length
                                Dim startPos As Integer = InStr(Text, FindText, CompareMethod.Text) - 1
                                ' The next search starts just past the current match, so matches
                                ' never overlap. For example, with "ab" in "ab-ab", startPos is 0,
                                ' the search starts at position 3, finds 4, and pos becomes 3.
                                Dim pos As Integer = InStr(startPos + searchstrlength + 1, Text, FindText, CompareMethod.Text) - 1
                                ' A second match sends control into the loop, which adds one new
                                ' duplicate per match. With exactly one match, the else branch
                                ' narrows the first duplicate itself.
                                If pos > 0 Then
                                    While (startPos >= 0)
                                        Dim mNewRange As Object = mRange.Duplicate
                                        mNewRange.SetRange(mRange.Start + startPos, mRange.Start + startPos + searchstrlength)
                                        FoundItems.Add(mNewRange)
                                        ' After the last match, pos is -1, so startPos becomes -1
                                        ' and the loop stops once that last match has been added.
                                        startPos = pos
                                        If Not startPos = -1 Then
                                            pos = InStr(startPos + searchstrlength + 1, Text, FindText, CompareMethod.Text) - 1
                                        End If
                                    End While
                                Else
                                    mRange.SetRange(mRange.Start + startPos, mRange.Start + startPos + searchstrlength)
                                    FoundItems.Add(mRange)
                                End If
                            End If
                        End With
                    End If
                Next
            Next
        Next
    End Sub
    ''' <summary>
    ''' Returns raw COM ranges, one per match, in story order. Each story type allowed by CheckStory
    ''' is searched, along with the stories chained to it. Header text frames follow if
    ''' FindTypes.TextFrames is set. Timing is measured and logged only when Portal.LogGetTables is
    ''' on.
    ''' </summary>
    Friend Shared Function FindRangesInner(ByVal Document As Document, ByVal FindText As String) As ArrayList
        Dim st As DateTime
        If Portal.LogGetTables Then st = DateTime.Now
        Dim FoundItems As New ArrayList
        Dim WordDoc As Object = Document.InnerDocument
        For Each StoryRange As Object In WordDoc.StoryRanges
            If CheckStory(StoryRange) Then
                With StoryRange.Find
                    ' Clearing formatting makes the search match on text alone, not on formatting
                    ' left over from an earlier Find on the same story.
                    .ClearFormatting()
                    .Text = FindText
                    ' Each successful Execute moves the Find's parent range onto the match.
                    ' Duplicate takes a snapshot before the next Execute moves it on.
                    Do While .Execute
                        FoundItems.Add(.Parent.Duplicate)
                    Loop
                End With
                ' StoryRanges yields only the first story of each type, so the linked stories of
                ' that type are reached through NextStoryRange. They are searched without another
                ' CheckStory call.
                Do While Not StoryRange.NextStoryRange Is Nothing
                    StoryRange = StoryRange.NextStoryRange
                    With StoryRange.Find
                        .ClearFormatting()
                        .Text = FindText
                        Do While .Execute
                            FoundItems.Add(.Parent.Duplicate)
                        Loop
                    End With
                Loop
            End If
        Next
        ' Header shape frames are searched on top of the story walk whenever TextFrames is set.
        If FindTypes.TextFrames Then
            FindTextFramesInHeaderFooter(WordDoc, FoundItems, FindText)
        End If
        If Portal.LogGetTables Then
            Dim et As DateTime = DateTime.Now
            Document.Application.Portal.Trace.LogTiming(Format(et, "HH:mm:ss.ffff") & " word - search completed: " & FoundItems.Count, CInt(et.Subtract(st).TotalMilliseconds))
        End If
        Return FoundItems
    End Function
    ''' <summary>
    ''' Shared search filter read by CheckStory and FindRangesInner. As a structure field it starts
    ''' with every flag False, so searches return nothing until a caller sets flags.
    ''' </summary>
    Public Shared FindTypes As FindTypesInfo
    Public Structure FindTypesInfo
        Public MainText As Boolean
        Public Footnotes As Boolean
        Public Endnotes As Boolean
        Public Comments As Boolean
        Public TextFrames As Boolean
        Public Headers As Boolean
        Public Footers As Boolean
        Public PositionFrames As Boolean
    End Structure
    ''' <summary>
    ''' Wraps each raw match in a Range built on the document's Application. No matches gives an
    ''' empty array, never Nothing, so callers can loop over the result without a null check.
    ''' </summary>
    Public Shared Function FindRanges(ByVal Document As Document, ByVal FindText As String) As Range()
        Dim FoundItems As ArrayList = FindRangesInner(Document, FindText)
        If FoundItems.Count > 0 Then
            Dim st As DateTime
            If Portal.LogGetTables Then st = DateTime.Now
            Dim RangeItems(FoundItems.Count - 1) As Range
            For i As Integer = 0 To FoundItems.Count - 1
                RangeItems(i) = New Range(Document.Application, FoundItems(i))
            Next
            If Portal.LogGetTables Then
                Dim et As DateTime = DateTime.Now
                Document.Application.Portal.Trace.LogTiming(Format(et, "HH:mm:ss.ffff") & " Find (Ranges): " & FoundItems.Count, CInt(et.Subtract(st).TotalMilliseconds))
            End If
            Return RangeItems
        Else
            Return New Range() {}
        End If
    End Function
    ''' <summary>
    ''' Empties the range, then inserts one of two Wingdings symbols chosen by IsChecked.
    ''' </summary>
    Friend Sub InsertCheckBox(ByVal IsChecked As Boolean)
        m_Range.text = ""
        If IsChecked Then
            m_Range.InsertSymbol(-3842, "Wingdings", True)
        Else
            m_Range.InsertSymbol(-3928, "Wingdings", True)
        End If
    End Sub
    Friend Sub InsertPicture(ByVal FileName As String)
        m_Range.text = ""
        ' The range is emptied first so the picture replaces its content. The False argument is
        ' LinkToFile, so the picture is embedded.
        m_Range.InlineShapes.AddPicture(FileName, False)
    End Sub
    Public Sub InsertAfter(ByVal text As String)
        m_Range.InsertAfter(text)
    End Sub
    ''' <summary>
    ''' Maps each BreakType member to the numeric break code for the COM call. A value not listed in
    ''' the Select Case inserts nothing.
    ''' </summary>
    Public Sub InsertBreak(ByVal type As BreakType)
        Select Case type
            Case BreakType.Column
                m_Range.insertbreak(8)
            Case BreakType.Line
                m_Range.insertbreak(6)
            Case BreakType.LineClearLeft
                m_Range.insertbreak(9)
            Case BreakType.LineClearRight
                m_Range.insertbreak(10)
            Case BreakType.Page
                m_Range.insertbreak(7)
            Case BreakType.SectionContinuous
                m_Range.insertbreak(3)
            Case BreakType.SectionEvenPage
                m_Range.insertbreak(4)
            Case BreakType.SectionNextPage
                m_Range.insertbreak(2)
            Case BreakType.SectionOddPage
                m_Range.insertbreak(5)
            Case BreakType.TextWrapping
                m_Range.insertbreak(11)
        End Select
    End Sub
    ''' <summary>
    ''' Copies the whole content of FromDocument to the clipboard, replacing what the clipboard
    ''' held, and pastes it over this range. Marking spelling and grammar as checked stops proofing
    ''' marks on the inserted text.
    ''' </summary>
    Public Sub InsertContent(ByVal FromDocument As Document)
        FromDocument.InnerDocument.Content.Copy()
        Paste(m_Range)
        m_Range.SpellingChecked = True
        m_Range.GrammarChecked = True
    End Sub
    Public Sub InsertFile(ByVal FileName As String, ByVal AsLink As Boolean, ByVal AsAttachment As Boolean)
        ' The omitted argument is the range within the file, and False turns off the conversion
        ' prompt. Both checked flags are set for the same reason as in InsertContent.
        m_Range.InsertFile(FileName, , False, AsLink, AsAttachment)
        m_Range.SpellingChecked = True
        m_Range.GrammarChecked = True
    End Sub
    Friend Sub InsertHTML(ByVal HTMLText As String)
        ' HTML goes through temporary files under the portal's TempPath, and the returned path is
        ' inserted as a file.
        Dim FilePath As String = HtmlHelper.DocumentToFiles(HTMLText, m_Portal.TempPath, False, Nothing)
        InsertFile(FilePath, False, False)
        ' Walks every inline shape in the whole document, not only this range. Shapes with a
        ' LinkFormat get their picture saved into the document and the link broken, so they stop
        ' pointing at the temporary files deleted next.
        For iteration As Integer = 1 To CInt(m_Range.document.InlineShapes.Count)
            Dim LinkFormat As Object = m_Range.document.InlineShapes.Item(iteration).LinkFormat
            If Not LinkFormat Is Nothing Then
                LinkFormat.SavePictureWithDocument = True
                LinkFormat.BreakLink()
            End If
        Next
        ' Cleanup failures are swallowed because the content is already inserted.
        Try
            HtmlHelper.CleanupFiles(FilePath)
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Converts RTF by loading it into an off-screen RichTextBox, copying everything to the
    ''' clipboard and pasting at the range, which overwrites the clipboard's previous content.
    ''' </summary>
    Friend Sub InsertRTF(ByVal RtfText As String)
        Dim TempRTF As New RichTextBox
        TempRTF.Rtf = RtfText & ""
        TempRTF.AppendText(ControlChars.CrLf) 'Required by word!
        TempRTF.SelectAll()
        TempRTF.Copy()
        Paste(m_Range)
        TempRTF.Dispose()
    End Sub
    Public Property Text() As String
        Get
            Return m_Range.Text
        End Get
        Set(ByVal value As String)
            m_Range.text = value
        End Set
    End Property
    ''' <summary>
    ''' If PasteAndFormat throws, PasteSpecial is tried instead. An error from that second call
    ''' propagates to the caller.
    ''' </summary>
    Public Shared Sub Paste(ByVal Range As Object)
        Try
            Range.PasteAndFormat(0)
        Catch ex As Exception
            Range.PasteSpecial(, False, 2, , , , )
        End Try
    End Sub
    ''' <summary>
    ''' A count of 0 returns without touching the range. Otherwise the end moves by CharacterCount
    ''' units, forward when positive and backward when negative.
    ''' </summary>
    Public Sub MoveEnd(ByVal CharacterCount As Integer)
        If CharacterCount = 0 Then Exit Sub
        m_Range.MoveEnd(1, CharacterCount)
    End Sub
    ''' <summary>
    ''' After moving until a character from CharacterSet, one extra step in the same direction takes
    ''' the start over the character that stopped it. Only Forward is tested, so any other Direction
    ''' value counts as backward.
    ''' </summary>
    Public Sub MoveStartUntil(ByVal CharacterSet As String, ByVal Direction As Range.Constants)
        m_Range.movestartuntil(CharacterSet, CInt(Direction))
        If Direction = Range.Constants.Forward Then
            m_Range.MoveStart(1, +1)
        Else
            m_Range.MoveStart(1, -1)
        End If
    End Sub
    ''' <summary>
    ''' Same pattern for the end of the range: move until a character from CharacterSet, then one
    ''' more step, with any value other than Forward treated as backward.
    ''' </summary>
    Public Sub MoveEndUntil(ByVal CharacterSet As String, ByVal Direction As Range.Constants)
        m_Range.MoveendUntil(CharacterSet, CInt(Direction))
        If Direction = Range.Constants.Forward Then
            m_Range.Moveend(1, +1)
        Else
            m_Range.Moveend(1, -1)
        End If
    End Sub
    Public Sub ToNextLine()
        m_Range.MoveDown(5, 1)
    End Sub

    ''' <summary>
    ''' Font view of the owner's range. Every property reads and writes the range's Font live, with
    ''' nothing cached.
    ''' </summary>
    Public Class sFont
        Implements IDisposable
        Private m_Range As Object = Nothing
        Public Sub New(ByVal Range As Object)
            m_Range = Range
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            m_Range = Nothing
        End Sub
        Public Property Name() As String
            Get
                Return m_Range.Font.Name
            End Get
            Set(ByVal value As String)
                m_Range.Font.Name = value
            End Set
        End Property
        Public Property Size() As Single
            Get
                Return m_Range.Font.Size
            End Get
            Set(ByVal value As Single)
                m_Range.Font.Size = value
            End Set
        End Property
        Public Property Bold() As Boolean
            Get
                Return m_Range.Font.Bold
            End Get
            Set(ByVal value As Boolean)
                ' CInt(True) is -1 and CInt(False) is 0, so these integers are what the COM
                ' property receives. Reading converts any nonzero value back to True.
                m_Range.Font.Bold = CInt(value)
            End Set
        End Property
        Public Property Italic() As Boolean
            Get
                Return m_Range.Font.Italic
            End Get
            Set(ByVal value As Boolean)
                m_Range.Font.Italic = CInt(value)
            End Set
        End Property

        Public Property StrikeThrough() As Boolean
            Get
                Return m_Range.Font.StrikeThrough
            End Get
            Set(ByVal value As Boolean)
                m_Range.Font.StrikeThrough = CInt(value)
            End Set
        End Property
        ''' <summary>
        ''' Reading maps any nonzero underline value to True, and writing True stores -1.
        ''' </summary>
        Public Property Underline() As Boolean
            Get
                Return m_Range.Font.Underline
            End Get
            Set(ByVal value As Boolean)
                m_Range.Font.Underline = CInt(value)
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Paragraph formatting view of the owner's range, plus a tab stop helper that shares the same
    ''' range.
    ''' </summary>
    Public Class sParagraphFormat
        Implements IDisposable
        Private m_TabStops As sTabStops = Nothing
        Private m_Range As Object = Nothing
        Public Sub New(ByVal Range As Object)
            m_Range = Range
            m_TabStops = New sTabStops(m_Range)
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            m_Range = Nothing
            m_TabStops.Dispose()
        End Sub
        Public Property SpaceBefore() As Single
            Get
                Return m_Range.ParagraphFormat.SpaceBefore
            End Get
            Set(ByVal value As Single)
                ' Clearing the auto flag keeps the explicit spacing just set from being replaced
                ' by automatic spacing.
                m_Range.ParagraphFormat.SpaceBefore = value
                m_Range.paragraphformat.SpaceBeforeAuto = 0
            End Set
        End Property
        Public Property SpaceAfter() As Single
            Get
                Return m_Range.ParagraphFormat.SpaceAfter
            End Get
            Set(ByVal value As Single)
                m_Range.ParagraphFormat.SpaceAfter = value
                m_Range.paragraphformat.SpaceAfterAuto = 0
            End Set
        End Property
        Enum LineSpacingRule
            [Single] = 0
            OnePointFive = 1
            [Double] = 2
        End Enum
        ''' <summary>
        ''' Only three rules are named. A range using another rule reads back as an unnamed enum
        ''' value, because CType does not validate the value.
        ''' </summary>
        Public Property LineSpacing() As LineSpacingRule
            Get
                Return CType(m_Range.ParagraphFormat.LineSpacingRule, OblaTec.BW2Browser.Tools.OfficeIntegration.Word.Range.sParagraphFormat.LineSpacingRule)
            End Get
            Set(ByVal value As LineSpacingRule)
                m_Range.ParagraphFormat.LineSpacingRule = CInt(value)
            End Set
        End Property
        ''' <summary>
        ''' Goes through ParagraphFormat, while sParagraphs.Alignment goes through the Paragraphs
        ''' collection. Both use the sParagraphs.ParagraphAlignment values.
        ''' </summary>
        Public Property Alignment() As sParagraphs.ParagraphAlignment
            Get
                Return CType(m_Range.ParagraphFormat.Alignment, Word.Range.sParagraphs.ParagraphAlignment)
            End Get
            Set(ByVal value As sParagraphs.ParagraphAlignment)
                m_Range.ParagraphFormat.Alignment = CInt(value)
            End Set
        End Property
        ReadOnly Property TabStops() As sTabStops
            Get
                Return m_TabStops
            End Get
        End Property
        Public Class sTabStops
            Implements IDisposable
            Private m_Range As Object
            Public Sub New(ByVal Range As Object)
                m_Range = Range
            End Sub
            Public Sub Dispose() Implements IDisposable.Dispose
                m_Range = Nothing
            End Sub
            Enum TabStopAlignment
                Left = 0
                Center = 1
                Right = 2
                [Decimal] = 3
                Bar = 4
                List = 6
            End Enum
            Enum TabLeader
                Spaces = 0
                Dots = 1
                Dashes = 2
                Lines = 3
                Heavy = 4
                MiddleDot = 5
            End Enum
            Public Sub ClearAll()
                m_Range.ParagraphFormat.TabStops.ClearAll()
            End Sub
            ''' <summary>
            ''' Position is given in centimeters and converted to points by the application before
            ''' the stop is added. For example, 2.54 becomes 72.
            ''' </summary>
            Public Sub Add(ByVal Position As Single, ByVal Alignment As TabStopAlignment, ByVal Leader As TabLeader)
                m_Range.ParagraphFormat.TabStops.Add(m_Range.Application.CentimetersToPoints(Position), CInt(Alignment), CInt(Leader))
            End Sub
        End Class
    End Class
    ''' <summary>
    ''' Paragraph collection view of the owner's range, exposing only alignment.
    ''' </summary>
    Public Class sParagraphs
        Implements IDisposable
        Private m_Range As Object
        Public Sub New(ByVal Range As Object)
            m_Range = Range
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            m_Range = Nothing
        End Sub
        Enum ParagraphAlignment
            Left = 0
            Center = 1
            Right = 2
            Justify = 3
            Distribute = 4
            JustifyMed = 5
            JustifyHigh = 7
            JustifyLow = 8
            ThaiJustify = 9
        End Enum
        Public Property Alignment() As ParagraphAlignment
            Get
                Return CType(m_Range.Paragraphs.Alignment, ParagraphAlignment)
            End Get
            Set(ByVal value As ParagraphAlignment)
                m_Range.Paragraphs.Alignment = CInt(value)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Maps a story's StoryType to the FindTypes flag that allows searching it. Types 6, 7 and 10
    ''' share Headers, and 8, 9 and 11 share Footers. Any other type falls through and returns the
    ''' Boolean default, False.
    ''' </summary>
    Private Shared Function CheckStory(ByVal Story As Object) As Boolean
        Dim StoryType As Object = Story.StoryType
        If StoryType = 1 Then
            Return FindTypes.MainText
        ElseIf StoryType = 2 Then
            Return FindTypes.Footnotes
        ElseIf StoryType = 3 Then
            Return FindTypes.Endnotes
        ElseIf StoryType = 4 Then
            Return FindTypes.Comments
        ElseIf StoryType = 5 Then
            Return FindTypes.TextFrames OrElse FindTypes.PositionFrames
        ElseIf StoryType = 6 OrElse StoryType = 7 OrElse StoryType = 10 Then
            Return FindTypes.Headers
        ElseIf StoryType = 8 OrElse StoryType = 9 OrElse StoryType = 11 Then
            Return FindTypes.Footers
        End If
    End Function
    ''' <summary>
    ''' Returns the input unchanged unless DeleteMultipleParagraphs is set and the text is
    ''' non-empty.
    ''' </summary>
    Private Shared Function ReplaceMultipleParagraphs(ByVal ReplaceText As String, ByVal IsRTF As Boolean) As String
        If ReplaceText <> "" Then
            If DeleteMultipleParagraphs Then
                If IsRTF Then
                    ' A run of three \par lines is cut to two, repeating until none is left. Five
                    ' lines become four on the first pass, then three, then two.
                    Dim RTFSearch As String = "\par" & ControlChars.CrLf & "\par" & ControlChars.CrLf & "\par" & ControlChars.CrLf
                    If InStr(ReplaceText, RTFSearch, CompareMethod.Text) > 0 Then
                        Dim RTFReplace As String = "\par" & ControlChars.CrLf & "\par" & ControlChars.CrLf
                        While InStr(ReplaceText, RTFSearch, CompareMethod.Text) > 0
                            ReplaceText = Replace(ReplaceText, RTFSearch, RTFReplace)
                        End While
                    End If
                Else
                    ' Each doubled CrLf becomes one, repeating until none remain, so any run of
                    ' line breaks ends as a single CrLf. For example, three become two and then
                    ' one.
                    While InStr(ReplaceText, ControlChars.CrLf & ControlChars.CrLf, CompareMethod.Text) > 0
                        ReplaceText = Replace(ReplaceText, ControlChars.CrLf & ControlChars.CrLf, ControlChars.CrLf)
                    End While
                End If
            End If
        End If
        Return ReplaceText
    End Function
End Class
End Namespace
