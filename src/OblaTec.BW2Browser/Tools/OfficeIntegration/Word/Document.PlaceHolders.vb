' Fills a Word document from a business item by finding placeholder tags between the application's
' start and end tags and replacing them one kind at a time. It also prints the document to PDF
' through a PostScript file, and it repeats a bookmarked block on later pages. FindTags gets the
' hits from Range.FindRangesInner and stretches each one to its end tag. AdjustTag then completes
' nested tags, and each tag is stored either in a new Hashtable or in the TagReplacer.
' ReplaceBW2PlaceHolders attaches a TagReplacer to the item, seeds it from a scan or from the
' given Tags, runs the replacement passes in a fixed order and disposes the replacer. The
' m_AlreadySearched flag, set by the public FindTags, makes a later replace without Tags return at
' once.
Imports System.Runtime.InteropServices
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools.DataWrapper
Imports OblaTec.BW2Browser.Config
Imports OblaTec.BW2Browser.Tools.OfficeIntegration
Imports OblaTec.BW2Global

Namespace Tools.OfficeIntegration.Word
  Partial Public Class Document

#Region "Print to PDF"
    Public Sub PrintToPDF(OutputFileName As String)

      ' The printer is captured before the switch so that the Finally block restores it, even when
      ' the switch or the conversion fails.
      Dim SavedPrinter As Object = m_App.InnerApplication.ActivePrinter
      Dim PD As Object = Nothing

      Try
        Try
          ' Any failure to select the printer is replaced by a plain message, and the original
          ' exception is dropped.
          m_App.InnerApplication.ActivePrinter = "PDFPrinter"
        Catch ex As Exception
          Throw New Exception("Printer 'PDFPrinter' doesn't exists.")
        End Try

        PD = CreateObject("PDFDistiller.PDFDistiller.1")
        If PD Is Nothing Then Throw New Exception("Acrobat Distiller is not installed.")

        With New IO.FileInfo(OutputFileName)
          ' The PostScript name keeps the output's base name, so "Report.docx" becomes TempPath &
          ' "AcrobatDistillerData\Report.ps". TempPath is concatenated directly, so it must
          ' already end with a separator.
          Dim PSFileName As String = m_App.Portal.TempPath & "AcrobatDistillerData" & "\" & Left(.Name, .Name.Length - .Extension.Length) & ".ps"
          FileTools.AssertPathExists(PSFileName, True)

          ' Background False makes Word finish writing the PostScript file before the distiller
          ' reads it. The file name and print-to-file arguments send the output to PSFileName
          ' instead of the printer.
          m_Doc.PrintOut(False, , , PSFileName, , , 0, , , , True, , , , , , , )
          PD.FileToPDF(PSFileName, OutputFileName, "Print")

          ' A failed delete of the intermediate PostScript file is ignored, so a leftover file
          ' never fails the export.
          Try
            FileFunctions.DeleteFile(PSFileName)
          Catch
          End Try
        End With
      Finally
        m_App.InnerApplication.ActivePrinter = SavedPrinter
        PD = Nothing
      End Try
    End Sub
#End Region

    ''' <summary>
    ''' Wraps the last paragraph's Word range in the project's Range type, which shares this
    ''' document's application object.
    ''' </summary>
    Public Function GetLastParagraph() As Range
      Dim R As Object = m_Doc.Paragraphs.Last.Range
      Return New Range(m_App, R)
    End Function

#Region "Page Repeats"
    ''' <summary>
    ''' Returns Nothing implicitly unless both bookmarks exist; the range runs from the start of
    ''' PageStart to the end of PageEnd.
    ''' </summary>
    Private Function GetPageRangeToRepeat() As Object
      If m_Doc.Bookmarks.Exists("PageStart") And m_Doc.Bookmarks.Exists("PageEnd") Then
        Return m_Doc.Range(m_Doc.Bookmarks("PageStart").Range.Start, m_Doc.Bookmarks("PageEnd").Range.End)
      End If
    End Function

    ''' <summary>
    ''' Copies the bookmarked block, with its formatting, to the top of every page from page 2
    ''' onward.
    ''' </summary>
    Private Sub RepeatText()

      ' PageCount is read again after each insertion, so pages added by the inserted text also
      ' receive the block. With 3 pages, pages 2 and 3 are filled unless the document grows.
      If PageCount > 1 Then
        Dim FromRange As Object = GetPageRangeToRepeat()
        If Not (FromRange Is Nothing) Then
          Dim I As Integer = 1
          Do
            I = I + 1
            m_Doc.GoTo(1, 1, I).FormattedText = FromRange.FormattedText
          Loop While PageCount > I
        End If
      End If
    End Sub
#End Region

#Region "Replace Place Holder Tags"

    Public Sub ReplaceBW2PlaceHolders(BItem As BusinessItem, Optional Prefix As String = "", Optional AdditionalFields As Hashtable = Nothing, Optional Tags As Hashtable = Nothing)

      Dim StartTime As Date
      If Portal.LogGetTables Then
        StartTime = Date.Now
      End If

      ' The document is scanned only when no Tags table, or an empty one, is supplied.
      Dim DontFindProperties As Boolean = ((Tags Is Nothing) OrElse Not (Tags.Count > 0))

      ' After the public FindTags has run, a call without Tags does nothing at all, not even the
      ' timing log.
      If m_AlreadySearched AndAlso DontFindProperties Then Exit Sub

      Dim R As TagReplacer = Nothing

      Try

        ' The replacer stays on BItem only for this call; the Finally block detaches it and
        ' disposes it.
        BItem.TagReplacer = New TagReplacer(BItem, Prefix, Application.StartTag, Application.EndTag)
        R = BItem.TagReplacer

        If DontFindProperties Then
          FindTags(R, Application.StartTag, False)
        Else
          ' A clone is used so the replacer's changes to its property table do not alter the
          ' caller's Hashtable, although the values themselves are shared.
          R.m_Properties = CType(Tags.Clone, Hashtable)
        End If

        ReplaceAdditionals(R, AdditionalFields)

        ReplaceConstants(R)

        ReplaceTags(R, TagReplacer.TagType.OpenItem, True)
        ReplaceTags(R, TagReplacer.TagType.Property, True)
        ReplaceTags(R, TagReplacer.TagType.Substring, True)
        ReplaceTags(R, TagReplacer.TagType.Function, True)
        ReplaceTags(R, TagReplacer.TagType.Table, True)
        ReplaceTags(R, TagReplacer.TagType.Translation, True)
        ReplaceTags(R, TagReplacer.TagType.CacheTranslation, True)
        ReplaceTags(R, TagReplacer.TagType.IfClause, True)
        ReplaceTags(R, TagReplacer.TagType.Picture, True)
        ReplaceTags(R, TagReplacer.TagType.Format, True)
        ReplaceTags(R, TagReplacer.TagType.InsertDocument, True)


        ' The event is raised before the replacer is disposed, so handlers can still use it.
        RaiseEvent OnAfterResolvePlaceHolder(Me, R)

      Finally
        If Not (R Is Nothing) Then
          R.Dispose()
          R = Nothing
        End If
        BItem.TagReplacer = Nothing
      End Try

      If Portal.LogGetTables Then
        Dim Ts2 = Date.Now
        m_App.Portal.Trace.LogTiming(Format(Ts2, "HH:mm:ss.ffff") & " ...... word - replace completed", Ts2.Subtract(StartTime).TotalMilliseconds)
      End If


    End Sub

    ''' <summary>
    ''' Valid means, after removing every "&lt;&gt;", that the first start tag is at position 0 and
    ''' no second start tag follows. A second one is allowed only if the tag contains "if:". With
    ''' "&lt;" as the start tag: "&lt;Name&gt;" passes, "x&lt;Name&gt;" fails, and
    ''' "&lt;If:&lt;A&gt;&gt;" passes.
    ''' </summary>
    Private Function IsValid(ByVal Tag As String) As Boolean

      Dim TagUse As String = If(Tag, "")
      TagUse = If(Replace(Tag, "<>", ""), "")
      Dim Temp As String = Application.StartTag.ToLower(System.Globalization.CultureInfo.InvariantCulture)
      Dim SI As Integer = TagUse.IndexOf(Temp, StringComparison.InvariantCultureIgnoreCase)
      Dim HasXtraStart As Boolean = ((SI + 1 < TagUse.Length AndAlso (TagUse.IndexOf(Temp, SI + 1, StringComparison.InvariantCultureIgnoreCase) > -1) AndAlso (InStr(Tag, "if:", vbTextCompare) <= 0)) OrElse SI > 0)

      Return SI <> -1 AndAlso Not (HasXtraStart)
    End Function

    ''' <summary>
    ''' The expected prefix is the start tag, the optional prefix and a keyword for the kind; the
    ''' Property kind adds no keyword. Example with "&lt;" and "&gt;": "&lt;Format:Date+x&gt;" with
    ''' AdditionalText "x" gives "Date".
    ''' </summary>
    Private Function GetTag(R As TagReplacer, ByVal Type As TagReplacer.TagType, TagInfo As TagReplacer.TagInfo, UsePrefix As Boolean) As String

      Dim TagName As String = Application.StartTag
      If UsePrefix Then TagName &= R.Prefix

      Select Case Type
        Case TagReplacer.TagType.OpenItem : TagName &= "OpenItem:"
        Case TagReplacer.TagType.Table : TagName &= "Table:"
        Case TagReplacer.TagType.Translation : TagName &= "Translate:"
        Case TagReplacer.TagType.CacheTranslation : TagName &= "TranslateCache:"
        Case TagReplacer.TagType.Function : TagName &= "InvokeFunction:"
        Case TagReplacer.TagType.Picture : TagName &= "Picture:"
        Case TagReplacer.TagType.Substring : TagName &= "Substring:"
        Case TagReplacer.TagType.Format : TagName &= "Format:"
        Case TagReplacer.TagType.InsertDocument : TagName &= "InsertDocument:"
        Case TagReplacer.TagType.IfClause : TagName &= "If:"
      End Select

      Dim TagRange As Object = TagInfo.TagRange
      If TagRange.Text = "" OrElse InStr(CStr(TagRange.Text), TagName, vbTextCompare) <= 0 Then Return ""

      ' This moves TagInfo.TagRange itself, so the stored range ends up covering exactly the tag.
      AdjustRange(TagRange, TagName)
      Dim Tag As String = TagRange.Text
      If IsValid(Tag) Then
        Tag = If(Replace(Tag, TagName, "", , , vbTextCompare), "")
        ' A ">" end tag is trimmed only at the end, so closing characters of nested tags inside
        ' are kept. Any other end tag is removed everywhere in the text.
        If Application.EndTag = ">" Then
          Tag = If(Tag.TrimEnd(">"c), "")
        Else
          Tag = If(Replace(Tag, Application.EndTag, "", , , vbTextCompare), "")
        End If

        If Not String.IsNullOrEmpty(TagInfo.AdditionalText) Then Tag = If(Replace(Tag, "+" & TagInfo.AdditionalText, ""), "")

        Return Tag.Trim
      End If
      Return ""

    End Function

    Private Function AdjustTag(ByVal TagName As String, ByVal Range As Object, ByVal StartTag As String, ByVal EndTag As String) As String
      ' Otimister Ansatz, erstmal davon ausgehen, dass der Tag korrekt ist, das macht die ganze Angelegenheit eiges schneller
      Dim SC As Integer = Split(TagName, StartTag, , vbTextCompare).GetUpperBound(0)
      Dim EC As Integer = Split(TagName, EndTag, , vbTextCompare).GetUpperBound(0)

      Dim MoveOffset As Integer = 0
      ' Uneven counts mean a nested tag swallowed the first end tag, so the text is extended one
      ' end tag at a time. For example, "<If:<A>" has 2 starts and 1 end and grows to "<If:<A>>".
      If SC <> EC Then
        Dim R As Object = Range.Duplicate
        Do
          R.Collapse(0)
          R.MoveEndUntil(EndTag)
          ' This flag catches an extension that found no text before the end tag, so the loop
          ' stops instead of spinning at the end of the document.
          Dim EmptyExit As Boolean = (R.text = "")

          R.MoveEnd(, EndTag.Length)
          Dim NewF As String = R.Text & ""
          If NewF.Length > 0 Then
            TagName = TagName & NewF
            MoveOffset = MoveOffset + NewF.Length
          Else
            Exit Do
          End If

          If EmptyExit Then Exit Do
          SC = Split(TagName, StartTag, , vbTextCompare).GetUpperBound(0)
          EC = Split(TagName, EndTag, , vbTextCompare).GetUpperBound(0)
        Loop While SC <> EC
      End If

      ' Only the passed Range is extended by the total appended length; the duplicate was used
      ' just for probing.
      If MoveOffset > 0 Then
        Range.MoveEnd(, MoveOffset)
      End If

      Return TagName

    End Function

    ''' <summary>
    ''' Moves the range start past other start tags until it begins with the requested one, shrinks
    ''' it to that prefix, then stretches the end through the next end tag.
    ''' </summary>
    Private Sub AdjustRange(Range As Object, StartTag As String)

      Dim Temp As String = Application.StartTag
      If Not Range.Text.StartsWith(StartTag) Then
        If Range.Text.StartsWith(Temp) Then
          Do While Not Range.Text.StartsWith(StartTag)
            Range.SetRange(Range.Start + Temp.Length, Range.End)
            Range.MoveStartUntil(Temp)
            ' This guard stops the loop once the range is empty, in case the wanted start tag is
            ' never found.
            If Range.End <= Range.Start Then Exit Do
          Loop
          Range.SetRange(Range.Start, Range.Start + StartTag.Length)
        Else
          Range.MoveStartUntil(Temp)
        End If
      End If

      Temp = Application.EndTag
      If Not Range.Text.EndsWith(Temp) Then
        Range.MoveEndUntil(Temp)
        Range.MoveEnd(, Temp.Length)
      End If

    End Sub

    ''' <summary>
    ''' Marks the document as scanned, so a later ReplaceBW2PlaceHolders call without Tags skips its
    ''' work.
    ''' </summary>
    Public Function FindTags() As Hashtable
      m_AlreadySearched = True
      Return FindTags(Nothing, Application.StartTag, False)
    End Function

    Private Function FindTags(TR As TagReplacer, ByVal FindText As String, Optional OnlyProperties As Boolean = False) As Hashtable
      Dim H As Hashtable = New Hashtable

      Dim Ts1 As Date
      If Portal.LogGetTables Then
        Ts1 = Date.Now
      End If

      Dim Cnt As Integer = 0
      Try
        Dim Ranges As Collections.ArrayList = Range.FindRangesInner(Me, FindText)

        For I As Integer = 0 To Ranges.Count - 1
          Dim R As Object = Ranges(I)
          ' The text of the hit is captured before the range is extended and is used as the start
          ' tag when counting in AdjustTag.
          Dim FindU As String = R.Text

          Dim EndTag As String = Application.EndTag

          R.MoveEndUntil(EndTag)
          R.MoveEnd(, EndTag.Length)
          Dim Txt2 As String = R.Text & ""

          Dim OK As Boolean = True
          ' Empty "<>" pairs are skipped; with OnlyProperties, any tag containing ":" is also
          ' skipped because it is a typed tag rather than a plain property.
          If Txt2 = "<>" Then
            OK = False
          ElseIf OnlyProperties AndAlso (InStr(Txt2, ":") > 0) Then
            OK = False
          End If
          If OK Then
            Txt2 = AdjustTag(Txt2, R, FindU, EndTag)
            Cnt = Cnt + 1
            If TR Is Nothing Then
              TagReplacer.AddField(H, Txt2, R, FindU, EndTag)
            Else
              TR.AddField(Txt2, FindU, EndTag, R)
            End If
          End If
        Next

      Catch ex As Exception
        ' Errors are traced and swallowed, so the fields collected before the failure are still
        ' returned.
        m_App.Portal.Trace.BW2Trace(ex, Me)
      End Try

      If Portal.LogGetTables Then
        Dim Ts2 = Date.Now
        m_App.Portal.Trace.LogTiming(Format(Ts2, "HH:mm:ss.ffff") & " word - searched for '" & FindText & "': " & Cnt, Ts2.Subtract(Ts1).TotalMilliseconds)
      End If

      ' Without a replacer the new table is returned; otherwise the fields were added to the
      ' replacer, and its Properties are returned.
      If TR Is Nothing Then
        Return H
      End If

      Return TR.Properties

    End Function

#End Region

  End Class
End Namespace
