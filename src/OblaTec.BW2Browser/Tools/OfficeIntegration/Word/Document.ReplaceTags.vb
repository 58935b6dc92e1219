' Fills placeholder tags in a Word document from a TagReplacer and formats tables. The document is
' driven through late-bound COM objects. ReplaceTags walks the tags of one tag type and sends each
' one to a type-specific handler, such as ReplaceProperties or ReplaceTable. ReplaceAdditionals
' and ReplaceConstants fill property tags from a caller's hashtable and from the application
' environment. When Portal.LogGetTables is set, each pass logs how many tags it changed and how
' long it took. The nested WTables class collects and wraps the document's tables and holds
' helpers that size a table for MaxRows-limited output.
Imports System.Windows.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports System.IO
Imports OblaTec.BW2Browser.Tools


Namespace Tools.OfficeIntegration.Word


    Partial Public Class Document

#Region " Private methods "
        ''' <summary>
        ''' Saves the document's spelling and grammar marking, then turns it off during bulk edits.
        ''' GainPerformance must run before the edits and Restore after, with the value
        ''' GainPerformance returned.
        ''' </summary>
        Private Structure Settings
            Public ShowGrammaticalErrors As Boolean
            Public ShowSpellingErrors As Boolean
            ''' <summary>
            ''' Reads both flags through late binding, then sets them to False. If any step throws,
            ''' the function ends without a Return, so the default Settings comes back with both
            ''' flags False.
            ''' </summary>
            Public Shared Function GainPerformance(ByVal Document As Object) As Settings
                Try
                    Dim S As Settings

                    S.ShowGrammaticalErrors = CBool(Document.ShowGrammaticalErrors)
                    S.ShowSpellingErrors = CBool(Document.ShowSpellingErrors)
                    Document.ShowGrammaticalErrors = False
                    Document.ShowSpellingErrors = False

                    Return S

                Catch
                End Try

            End Function
            ''' <summary>
            ''' Writes the saved flags back to the document. Errors are swallowed so that restoring
            ''' can never break the caller.
            ''' </summary>
            Public Shared Sub Restore(ByVal Document As Object, ByVal Settings As Settings)
                Try
                    Document.ShowGrammaticalErrors = Settings.ShowGrammaticalErrors
                    Document.ShowSpellingErrors = Settings.ShowSpellingErrors
                Catch
                End Try
            End Sub

        End Structure


        ''' <summary>
        ''' Processes every tag of one type in TR.Properties(Type), an ArrayList of TagInfo. The
        ''' whole loop sits in one Try, so an exception traces the error and skips all remaining
        ''' tags of that type.
        ''' </summary>
        Private Sub ReplaceTags(ByVal TR As TagReplacer, ByVal Type As TagReplacer.TagType, ByVal UsePrefix As Boolean)
            Dim DX As DateTime
            ' DX is only captured when timing is logged, and it is read only under the same flag
            ' at the end.
            If OblaTec.BW2Browser.Portal.LogGetTables Then DX = DateTime.Now

            Dim NumberOfTags As Integer
            NumberOfTags = 0
            If TR.Properties.ContainsKey(Type) Then
                Try
                    Dim PList As ArrayList = CType(TR.Properties(Type), ArrayList)
                    Dim I As Integer
                    For I = 0 To PList.Count - 1
                        Dim Properties As TagReplacer.TagInfo
                        Dim V As String
                        Properties = CType(PList(I), Object)
                        V = ""
                        ' With UsePrefix set, only tags whose name begins with the start tag
                        ' followed by TR.Prefix are considered. A tag left with an empty value is
                        ' skipped entirely.
                        If UsePrefix = False OrElse Properties.TagName.StartsWith(Application.StartTag & TR.Prefix) Then
                            V = GetTag(TR, Type, Properties, True)
                        End If
                        If V <> "" Then

                            Dim rv As Boolean = False
                            ' A handler can resolve the placeholder itself and set rv to True.
                            ' That ends the whole method at once, so later tags of this type are
                            ' not processed and no timing line is written.
                            RaiseEvent OnResolvePlaceHolder(Me, TR, Type, Properties, rv)
                            If rv Then Exit Sub

                            Select Case Type
                                Case TagReplacer.TagType.Property
                                    NumberOfTags = NumberOfTags + 1
                                    ReplaceProperties(TR, V, Properties)
                                Case TagReplacer.TagType.OpenItem
                                    NumberOfTags = NumberOfTags + 1
                                    ' The item is opened from the tag's value, and the placeholder
                                    ' text is then removed from the document.
                                    TR.OpenItem(V)
                                    Properties.TagRange.Text = ""
                                Case TagReplacer.TagType.Table
                                    NumberOfTags = NumberOfTags + 1
                                    ReplaceTable(TR, Properties)
                                Case TagReplacer.TagType.Translation
                                    Dim Text As String = TR.GetTranslation(V)
                                    ' The lookup sets TR.ToApply. When it is False, the tag stays
                                    ' in the document untouched and is not counted. The same
                                    ' pattern is used by the translation, substring, format,
                                    ' picture and document cases below.
                                    If TR.ToApply = False Then Continue For
                                    NumberOfTags = NumberOfTags + 1
                                    Properties.TagRange.Text = Text & Properties.AdditionalText
                                Case TagReplacer.TagType.CacheTranslation
                                    Dim Text As String = TR.GetCacheTranslation(V)
                                    If TR.ToApply = False Then Continue For
                                    NumberOfTags = NumberOfTags + 1
                                    Properties.TagRange.Text = Text & Properties.AdditionalText
                                Case TagReplacer.TagType.Function
                                    NumberOfTags = NumberOfTags + 1
                                    ' The tag is counted before the call. If InvokeFunction throws
                                    ' or ToApply is False, S stays empty and the placeholder is
                                    ' simply erased.
                                    Dim S As String = ""
                                    Try
                                        Dim Text As String = TR.InvokeFunction(V)
                                        If TR.ToApply = True Then
                                            S = Text & Properties.AdditionalText
                                        End If
                                    Catch ex As Exception
                                        m_App.Portal.Trace.BW2Trace(ex, Me)
                                    End Try
                                    Properties.TagRange.Text = S
                                Case TagReplacer.TagType.Picture
                                    Dim Pictures As ArrayList = TR.GetDocuments(V)
                                    If TR.ToApply = False Then Continue For
                                    ' Each picture path gets its own Range over the tag range and
                                    ' adds one to the count. An empty list leaves the tag text in
                                    ' place.
                                    For PI As Integer = 0 To Pictures.Count - 1
                                        NumberOfTags = NumberOfTags + 1
                                        Dim True_Range As New Range(Application, Properties.TagRange)
                                        True_Range.InsertPicture(CType(Pictures(PI), String))
                                    Next
                                Case TagReplacer.TagType.Substring
                                    Dim Parttext As String = TR.GetPartOfText(V)
                                    If TR.ToApply = False Then Continue For
                                    NumberOfTags = NumberOfTags + 1
                                    Properties.TagRange.Text = Parttext & Properties.AdditionalText
                                Case TagReplacer.TagType.Format
                                    Dim Parttext As String = TR.GetFormattedText(V)
                                    If TR.ToApply = False Then Continue For
                                    NumberOfTags = NumberOfTags + 1
                                    Properties.TagRange.Text = Parttext & Properties.AdditionalText
                                Case TagReplacer.TagType.InsertDocument

                                    Dim Docs As ArrayList = TR.GetDocuments(V)
                                    If TR.ToApply = False Then Continue For
                                    Dim Ra As New Range(Application, Properties.TagRange)
                                    ' All documents are inserted through the same Range. Each one
                                    ' is closed without saving in Finally, so a failed insert does
                                    ' not leave it open.
                                    For I2 As Integer = 0 To Docs.Count - 1
                                        NumberOfTags = NumberOfTags + 1
                                        Dim Dc As New Document(Application, CStr(Docs(I2)), AccessMethod.Open)
                                        Try
                                            Ra.InsertContent(Dc)
                                        Finally
                                            Dc.Close(False)
                                        End Try
                                    Next
                                Case TagReplacer.TagType.IfClause
                                    NumberOfTags = NumberOfTags + 1
                                    ' This case has no ToApply check, so the evaluated result,
                                    ' plus any additional text, always replaces the tag.
                                    Properties.TagRange.Text = TR.EvaluateIfClause(V) & Properties.AdditionalText
                            End Select
                        End If

                    Next
                Catch Ex As Exception
                    m_App.Portal.Trace.BW2Trace(Ex, Me)
                End Try
            End If

            If OblaTec.BW2Browser.Portal.LogGetTables Then
                Dim DY As DateTime
                DY = DateTime.Now
                ' Logs the time of day, the tag type and the count, with the elapsed milliseconds.
                ' For example, three property tags handled in 120 ms log "... word - replace
                ' type:Property : 3" with 120.
                m_App.Portal.Trace.LogTiming(Format(DY, "HH:mm:ss.ffff") & " word - replace type:" & Type.ToString & " : " & NumberOfTags, CInt(DY.Subtract(DX).TotalMilliseconds))
            End If

        End Sub

        ''' <summary>
        ''' Fills property tags from a caller-supplied hashtable keyed by the full tag name. Nothing
        ''' happens when Fields is Nothing or empty, or when there are no property tags.
        ''' </summary>
        Private Sub ReplaceAdditionals(ByVal TR As TagReplacer, ByVal Fields As Hashtable)
            Dim DX As DateTime
            If OblaTec.BW2Browser.Portal.LogGetTables Then DX = DateTime.Now

            Dim NumberOfStaticTags As Integer
            NumberOfStaticTags = 0
            If Fields IsNot Nothing AndAlso Fields.Count > 0 AndAlso TR.Properties.ContainsKey(TagReplacer.TagType.Property) Then
                Try
                    Dim PList As ArrayList = CType(TR.Properties(TagReplacer.TagType.Property), ArrayList)
                    For I As Integer = 0 To PList.Count - 1
                        Dim Properties As TagReplacer.TagInfo
                        Properties = CType(PList(I), Object)
                        ' Only tags whose exact TagName is a key are replaced, and only if GetTag
                        ' still yields a value for them. The stored value is cast to String and
                        ' written as plain text.
                        If Fields.ContainsKey(Properties.TagName) Then
                            If GetTag(TR, TagReplacer.TagType.Property, Properties, True) <> "" Then
                                NumberOfStaticTags = NumberOfStaticTags + 1
                                Properties.TagRange.Text = CType(Fields(Properties.TagName), String)
                            End If
                        End If
                    Next
                Catch Ex As Exception
                    m_App.Portal.Trace.BW2Trace(Ex, Me)
                End Try
            End If

            If OblaTec.BW2Browser.Portal.LogGetTables Then
                Dim DY As DateTime
                DY = DateTime.Now
                m_App.Portal.Trace.LogTiming(Format(DY, "HH:mm:ss.ffff") & " word - replace type: additional fields: " & NumberOfStaticTags, CInt(DY.Subtract(DX).TotalMilliseconds))
            End If

        End Sub

        ''' <summary>
        ''' Fills property tags that name a constant: two built-in paths, or an entry in the
        ''' application's Environment collection.
        ''' </summary>
        Private Sub ReplaceConstants(ByVal TR As TagReplacer)
            Dim DX As DateTime
            If OblaTec.BW2Browser.Portal.LogGetTables Then DX = DateTime.Now

            Dim NumberOfStaticTags As Integer
            NumberOfStaticTags = 0
            If TR.Properties.ContainsKey(TagReplacer.TagType.Property) Then
                Try
                    Dim E As Collections.Specialized.NameValueCollection
                    E = TR.BusinessItem.Application.Environment
                    ' The loop runs over a copy of the property list, so changes to the list in TR
                    ' do not affect this iteration.
                    Dim PList As New ArrayList(CType(TR.Properties(TagReplacer.TagType.Property), ArrayList))
                    Dim I As Integer
                    For I = 0 To PList.Count - 1
                        Dim Properties As TagReplacer.TagInfo
                        Dim V As String
                        Properties = CType(PList(I), Object)
                        ' Here GetTag is called with False as its last argument, unlike the other
                        ' passes, which pass True.
                        V = GetTag(TR, TagReplacer.TagType.Property, Properties, False)
                        If V <> "" Then
                            Select Case V
                                Case "BW2StartupPath"
                                    NumberOfStaticTags = NumberOfStaticTags + 1
                                    Properties.TagRange.text = TR.BusinessItem.Application.StartupPath
                                Case "BW2UserPath"
                                    NumberOfStaticTags = NumberOfStaticTags + 1
                                    Properties.TagRange.text = TR.BusinessItem.Portal.UserPath
                                Case Else
                                    Dim ConstVal As String
                                    ' NameValueCollection.Get returns Nothing for an unknown name,
                                    ' which VB treats as equal to "". Unknown or empty constants
                                    ' therefore leave the tag unchanged and uncounted.
                                    ConstVal = E.Get(V)
                                    If ConstVal = "" Then Continue For
                                    NumberOfStaticTags = NumberOfStaticTags + 1
                                    Properties.TagRange.Text = ConstVal
                            End Select
                        End If

                    Next
                Catch Ex As Exception
                    m_App.Portal.Trace.BW2Trace(Ex, Me)
                End Try
            End If

            If OblaTec.BW2Browser.Portal.LogGetTables Then
                Dim DY As DateTime
                DY = DateTime.Now
                m_App.Portal.Trace.LogTiming(Format(DY, "HH:mm:ss.ffff") & " word - replace type: constants: " & NumberOfStaticTags, CInt(DY.Subtract(DX).TotalMilliseconds))
            End If

        End Sub

        ''' <summary>
        ''' Writes a business property's value into the tag range. Tags whose item or property is
        ''' binary are left untouched.
        ''' </summary>
        Private Sub ReplaceProperties(ByVal R As TagReplacer, ByVal Tag As String, ByVal PInfo As TagReplacer.TagInfo)
            Dim TagSpecifier As String = PInfo.PropertyName
            If TagSpecifier = "" Then
                ' Without an explicit PropertyName, the property name comes from the tag text once
                ' the additional parts are stripped off.
                TagSpecifier = Utilities.ExcludeAdditionals(Tag, PInfo)
            End If
            Dim BI As BusinessItem = R.GetBusinessItem(PInfo, TagSpecifier)
            ' When no business item matches, the placeholder stays as it is.
            If BI Is Nothing Then Exit Sub
            Dim BP As BusinessProperty = BI.Properties(TagSpecifier)
            Select Case BP.DataType
                Case BusinessProperty.BusinessPropertyDataTypeEnum.tBytes, BusinessProperty.BusinessPropertyDataTypeEnum.tBinary, BusinessProperty.BusinessPropertyDataTypeEnum.tBinary
                    'File
                    Exit Sub
                Case Else
                    Dim S As String
                    S = CStr(BP.Value)
                    If S <> "" Then
                        ' Additional text is appended only to a non-empty value, so an empty
                        ' property erases the tag without leaving a stray suffix.
                        S = S & PInfo.AdditionalText
                    End If
                    Try
                        Dim Text As String
                        Text = S
                        ' Turns a Nothing value into an empty string, so StartsWith and InStr
                        ' below can run.
                        If Text Is Nothing Then Text = ""
                        ' Text starting with the RTF header is inserted as RTF. Text containing
                        ' "<html", in any case, is inserted as HTML. Everything else is written as
                        ' plain text.
                        Dim IsRTF As Boolean = Text.StartsWith("{\rtf1")
                        Dim IsHTML As Boolean = InStr(Text, "<html", CompareMethod.Text) > 0

                        If IsRTF OrElse IsHTML Then
                            Dim Ra As New Range(Application, PInfo.TagRange)
                            If IsRTF Then
                                Ra.InsertRTF(Text)
                            Else
                                Ra.InsertHTML(Text)
                            End If
                        Else
                            ' Plain text is normalised so that CRLF and lone LF both become CR,
                            ' Word's paragraph mark, and "¦" then becomes CRLF. For example, "A"
                            ' CRLF "B¦C" becomes "A" CR "B" CRLF "C". The order matters: if "¦"
                            ' were replaced first, the CRLF it produces would be turned into CR.
                            Text = Replace(Text, vbCrLf, vbCr) & ""
                            Text = Replace(Text, vbLf, vbCr) & ""
                            Text = Replace(Text, "¦", vbCrLf) & ""

                            PInfo.TagRange.text = Text
                        End If
                    Catch Ex As Exception
                        m_App.Portal.Trace.BW2Trace(Ex, Me)
                    End Try
            End Select
        End Sub

        ''' <summary>
        ''' Fills and formats the first table inside the tag's range. The tag value is an attribute
        ''' string read for DeleteIfEmpty, Name, MaxRows, AutoSize, Style and ShadingColor.
        ''' </summary>
        Private Sub ReplaceTable(ByVal R As TagReplacer, ByVal PInfo As TagReplacer.TagInfo)
            ' A table tag whose range holds no Word table does nothing.
            If PInfo.TagRange.Tables.Count <= 0 Then Exit Sub
            Dim P As New Document.WTables.Table(Application, PInfo.TagRange.Tables.Item(1))
            Dim TagParams As String = GetTag(R, TagReplacer.TagType.Table, PInfo, True)
            If TagParams = "" Then Exit Sub

            Dim Params As Collections.Specialized.StringDictionary = TextConverter.ParseAttributeString(TagParams)
            Dim S As String

            'Delete If Empty
            S = Params.Item("DeleteIfEmpty")
            Dim DeleteIfEnmpty As Boolean
            ' DeleteIfEmpty is on only for a case-insensitive "true". Any other value keeps an
            ' empty table.
            If S <> "" AndAlso String.Compare(S, "true", True) = 0 Then
                DeleteIfEnmpty = True
            End If
            Dim TableDisplayed As Boolean = False

            'Name
            Dim Name As String = Params.Item("Name")

            'MaxRows
            Dim MaxRows As Integer = 0
            S = Params.Item("MaxRows")
            If S <> "" Then
                MaxRows = CInt(S)
            End If
            Dim RA As New Range(Application, PInfo.TagRange)
            ' Without a Name, only the tag text is cleared, and the table stays unless
            ' DeleteIfEmpty is set. With a Name, FillTable reports whether data was filled. If it
            ' was not and DeleteIfEmpty is set, the range holding the table is cleared.
            If Name = "" Then
                RA.Text = ""
                TableDisplayed = Not DeleteIfEnmpty
            Else
                TableDisplayed = Tables.FillTable(P, RA, R.BusinessItem, Name, MaxRows) OrElse Not DeleteIfEnmpty
                If Not TableDisplayed Then
                    RA.Text = ""
                End If
            End If
            ' Formatting only applies to a table that is kept.
            If Not TableDisplayed Then Exit Sub

            'AutoSize
            S = Params.Item("AutoSize")
            Dim AutoSize As Boolean = False
            ' AutoSize defaults to on: it is off only when a value other than "true" is given.
            If S = "" OrElse String.Compare(S, "true", True) = 0 Then
                AutoSize = True
            End If

            'Style
            Dim Style As WTables.AutoFormatStyle = WTables.AutoFormatStyle.Standard
            S = Params.Item("Style")
            If S <> "" Then
                ' Style names are trimmed and compared in lower case. Unknown names keep the
                ' Standard style.
                Dim Token As String = S.Trim.ToLower(System.Globalization.CultureInfo.InvariantCulture)
                Select Case Token
                    Case "noborder" : Style = WTables.AutoFormatStyle.NoBorder
                    Case "none" : Style = WTables.AutoFormatStyle.None
                    Case "catalog" : Style = WTables.AutoFormatStyle.Catalog
                    Case "catalogvertical" : Style = WTables.AutoFormatStyle.CatalogVertical
                End Select

            End If

            'Shading Color
            S = Params.Item("ShadingColor")
            Dim ShadingColor As Integer = 0
            If S <> "" Then
                ' ShadingColor accepts either a plain number or "rgb(r,g,b)", which RGB packs as r
                ' + g*256 + b*65536. For example, rgb(0,128,0) gives 32768. Any other text leaves
                ' 0.
                If IsNumeric(S) Then
                    ShadingColor = CInt(S)
                ElseIf InStr(S, "rgb(", CompareMethod.Text) > 0 Then
                    S = Replace(S, "rgb(", "", , , CompareMethod.Text)
                    S = Replace(S, ")", "", , , CompareMethod.Binary)
                    Dim ColorItems() As String
                    ColorItems = Split(S, ",", , CompareMethod.Binary)
                    ShadingColor = RGB(CInt(ColorItems(0)), CInt(ColorItems(1)), CInt(ColorItems(2)))
                End If
            End If

            ' MaxRows is passed on to the formatting, so the layout matches the rows that
            ' FillTable produced.
            Tables.FormatTable(P, Style, AutoSize, ShadingColor, MaxRows, 0)

        End Sub

#End Region

#Region " "


        Partial Public Class WTables
            Implements IDisposable

            ''' <summary>
            ''' The wrapper Document and the COM document object it exposes through InnerDocument.
            ''' Dispose only drops both references.
            ''' </summary>
            Private m_Document As Document
            Private m_WordDoc As Object

            Public Sub New(ByVal Document As Document)
                m_Document = Document
                m_WordDoc = Document.InnerDocument
            End Sub

            Public Sub Dispose() Implements System.IDisposable.Dispose
                On Error Resume Next
                m_Document = Nothing
                m_WordDoc = Nothing
            End Sub

            Public Sub SelectTable(ByVal Table As Table)
                Table.InnerTable.Select()
            End Sub

            ''' <summary>
            ''' Collects tables in this order: for each section, its header tables and then its
            ''' footer tables, followed by the main body's tables. Each table is wrapped in a Table
            ''' object.
            ''' </summary>
            Public Function GetTables(Optional ByVal IncludeHeaderFooter As Boolean = True) As Table()
                Dim A As New ArrayList
                Dim B() As Table

                If IncludeHeaderFooter Then
                    Dim Section As Object
                    For Each Section In m_WordDoc.Sections
                        Dim Header As Object
                        For Each Header In Section.Headers
                            Dim Table As Object
                            For Each Table In Header.Range.Tables
                                A.Add(Table)
                            Next
                        Next

                        Dim Footer As Object
                        For Each Footer In Section.Footers
                            Dim Table As Object
                            For Each Table In Footer.Range.Tables
                                A.Add(Table)
                            Next
                        Next

                    Next
                End If

                Dim T As Object
                For Each T In m_WordDoc.Tables
                    A.Add(T)
                Next

                ' When no table is found, this makes a zero-length array rather than Nothing.
                ReDim B(A.Count - 1)
                Dim I As Integer
                For I = 0 To A.Count - 1
                    B(I) = New Document.WTables.Table(m_Document.Application, A.Item(I))
                Next

                Return B
            End Function

            ''' <summary>
            ''' Adds a new Rows by Columns table to the main document at the given Range and returns
            ''' it wrapped.
            ''' </summary>
            Public Function AddToMainDocument(ByVal Range As Object, ByVal Rows As Integer, ByVal Columns As Integer) As Table
                Return New Table(m_Document.Application, m_WordDoc.Tables.Add(Range, Rows, Columns))
            End Function

            ''' <summary>
            ''' Prepares side-by-side blocks when a table must break after MaxRows rows. The
            ''' original column list is repeated until there are Ceiling(RowCount / MaxRows) copies
            ''' in total. For example, 25 rows with MaxRows 10 gives 3 copies.
            ''' </summary>
            Private Sub AppendColumns(ByVal Columns As ArrayList, ByVal RowCount As Integer, ByVal MaxRows As Integer)
                If MaxRows > 0 AndAlso RowCount > MaxRows Then
                    ' Copies the list first, so AddRange only ever adds the original columns and
                    ' never the ones added in earlier passes.
                    Dim OriginalColumns As ArrayList = CType(Columns.Clone, ArrayList)
                    Dim I As Integer = CInt(System.Math.Ceiling(RowCount / MaxRows))
                    Dim J As Integer
                    For J = 2 To I
                        Columns.AddRange(OriginalColumns)
                    Next
                End If
            End Sub

            Private Sub SetValue(ByVal r As Range, ByVal Table As OblaTec.BW2Browser.Tools.Table, ByVal RowIndex As Integer, ByVal ColumnIndex As Integer, ByVal IsCheckBox As Boolean)
                ' A row index outside the data table clears the cell. This happens in the last
                ' block when the rows do not fill it.
                If RowIndex >= 0 AndAlso RowIndex < Table.RowCount Then
                    If IsCheckBox Then
                        Dim SAux As String = CType(Table.GetValue(RowIndex, ColumnIndex), String)
                        If SAux Is Nothing Then SAux = ""
                        ' A checkbox cell with "emptyicon" is unchecked. Otherwise the text is
                        ' converted with CBool, and text that cannot be converted also gives an
                        ' unchecked box.
                        If String.Compare(SAux.Trim, "emptyicon", True) = 0 Then
                            r.InsertCheckBox(False)
                        Else
                            Try
                                r.InsertCheckBox(CBool(SAux))
                            Catch
                                r.InsertCheckBox(False)
                            End Try
                        End If

                    Else
                        ' For text cells, the display value is used, with each "¦" turned into a
                        ' tab.
                        r.Text = Replace(Table.GetDisplayValue(RowIndex, ColumnIndex), "¦", vbTab)
                    End If
                Else
                    r.Text = ""
                End If

            End Sub

            ''' <summary>
            ''' Inserts below r as many rows as one block needs. That is RowCount, capped at MaxRows
            ''' when MaxRows is positive: 25 rows with MaxRows 10 insert 10 rows. Zero or negative
            ''' counts insert nothing.
            ''' </summary>
            Private Sub AddRows(ByVal WTB As Table, ByVal r As Range, ByVal RowCount As Integer, ByVal MaxRows As Integer)
                If RowCount <= 0 Then
                    Exit Sub
                End If
                If MaxRows > 0 AndAlso RowCount > MaxRows Then
                    WTB.InsertRowsBelow(r, MaxRows)
                Else
                    WTB.InsertRowsBelow(r, RowCount)
                End If
            End Sub


        End Class

#End Region

    End Class


End Namespace
