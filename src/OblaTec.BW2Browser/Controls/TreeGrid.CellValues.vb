' Works out what each TreeGrid cell shows: its formatted text, the ID behind a related column, its
' icons, and the cached properties available for a translation. GetText either asks the OLAP table
' for the value or follows the row node's DataLink into m_Table. It formats the value with
' GetFormattedText and, for related columns, can swap it for the source ID or the ID's translation
' from the portal cache. The picture functions resolve a key from the column's PictureBehaviour
' and look in m_TranslatedPics before asking the portal image store. GetListIDAt turns a click
' position inside a list cell into a list index and passes it to GetID. Many steps catch
' exceptions and fall back to an empty string, 0 or Nothing.
Imports System.Collections
Imports System.Drawing
Imports System.Globalization
Imports System.Windows.Forms
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Controls.Grid
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools

Namespace Controls

    Partial Public Class TreeGrid
        Inherits OblaTec.BW2Browser.Forms.Control

        ''' <summary>
        ''' Collects the cached property names for a translation into a case-insensitive sorted
        ''' list. A single business object adds its own cached fields. A group either adds every
        ''' member's fields or keeps only the columns its members share. A translation containing a
        ''' backslash adds the fields of the business objects at the last level of its translation
        ''' tree.
        ''' </summary>
        Private Function GetCachedProperties(ByVal Translation As String) As SortedList
            Dim UnilingualTranslation As Boolean
            Dim Info As IBrowseable
            Dim ColumnHash As HashSet(Of String)
            Dim EliminateColumns As Hashtable
            Dim TooManyEnabled As Hashtable
            Dim items() As String
            Dim s As String
            Dim BOInfo As BusinessObjectInfo
            Dim Columns As HashSet(Of String)
            Dim ColName As String
            Dim TableName As String
            Dim TooManyOverall As Boolean
            Dim BorderReached As Boolean
            Dim IndexEnum As IEnumerator
            Dim Columns2() As String
            Dim s2 As String
            Dim LastLevelBOIDs() As Long
            Dim j As Integer
            Dim BOID As Long
            Dim BOInfo2 As BusinessObjectInfo
            Dim ResultList As SortedList

            ' Keys that differ only in case count as the same key, so the list is sorted and
            ' compared without regard to case.
            ResultList = New SortedList(CaseInsensitiveComparer.DefaultInvariant)

            ' Examples: "Customer" gives True, "A\B" gives False, and an empty string gives False.
            UnilingualTranslation = Translation <> "" AndAlso InStr(Translation, "\") <= 0
            Info = DefaultBusinessObjectInfo
            ' Only with a translation without a backslash is the business object taken from the current row. A failed
            ' lookup leaves Info as Nothing, so the result is an empty list.
            If UnilingualTranslation AndAlso Info Is Nothing Then
                Try
                    Info = GetBOInfoFromBOID(m_Table.CurrentRowIndex, m_BOIDColumn)
                Catch
                End Try
            End If

            If Not Info Is Nothing Then
                Try
                    ' The condition holds for an empty translation or one without a backslash, so
                    ' the Else branch runs only for translations that contain a backslash.
                    If UnilingualTranslation OrElse InStr(Translation, "\") <= 0 Then
                        If TypeOf Info Is BusinessObjectInfo Then
                            AddCachedFields(CType(Info, BusinessObjectInfo), ResultList, UnilingualTranslation)
                        ElseIf TypeOf Info Is BusinessObjectGroupInfo Then
                            ' With a unilingual translation, the fields of each group member are
                            ' added one after another, and Exit Try skips the shared-column logic
                            ' below.
                            If UnilingualTranslation Then
                                items = Split(CType(Info, BusinessObjectGroupInfo).MembersID, ",")
                                For i = 0 To items.GetUpperBound(0)
                                    BOInfo = m_Portal.ConfigurationInfo.BusinessObjectInfos(CLng(items(i)))
                                    AddCachedFields(BOInfo, ResultList, UnilingualTranslation)
                                Next
                                Exit Try
                            End If

                            ' ColumnHash gathers the union of all member columns. EliminateColumns
                            ' and TooManyEnabled are keyed by the member's position k and hold
                            ' that member's column set and its Tables string.
                            ColumnHash = New HashSet(Of String)(StringComparer.InvariantCultureIgnoreCase)
                            EliminateColumns = New Hashtable(StringComparer.InvariantCultureIgnoreCase)
                            TooManyEnabled = New Hashtable(StringComparer.InvariantCultureIgnoreCase)

                            s = CType(Info, BusinessObjectGroupInfo).MembersID
                            items = Split(s, ",")
                            For k = 0 To items.GetUpperBound(0)
                                s = items(k)
                                If s <> "" Then
                                    BOInfo = m_Portal.ConfigurationInfo.BusinessObjectInfos(CLng(s))
                                    ' Only members without a CacheFilter take part in the
                                    ' shared-column check.
                                    If BOInfo.CacheFilter = "" Then

                                        Columns = New HashSet(Of String)(StringComparer.InvariantCultureIgnoreCase)
                                        For Each ColName In Split(BOInfo.CachedProperties, ";")
                                            ' Empty names, columns already seen for this member
                                            ' and special cache columns are skipped.
                                            If Not ColName = "" AndAlso Not Columns.Contains(ColName) AndAlso Not IsSpecialCacheColumn(ColName) Then
                                                If Not ColumnHash.Contains(ColName) Then
                                                    ColumnHash.Add(ColName)
                                                End If
                                                Columns.Add(ColName)
                                            End If
                                        Next
                                        EliminateColumns.Add(k, Columns)
                                        TooManyEnabled.Add(k, BOInfo.Tables)
                                    End If
                                End If
                            Next
                            For Each ColName In ColumnHash
                                ' A column whose table cannot be found is dropped.
                                TableName = m_Portal.ConfigurationInfo.GetTableByColumn(ColName)
                                If Not TableName = "" Then
                                    TooManyOverall = False : BorderReached = False
                                    ' Every member whose Tables list names the column's table must
                                    ' also carry the column, and at least one such member must
                                    ' exist. If a member lacks the column, BorderReached ends up
                                    ' False.
                                    IndexEnum = TooManyEnabled.Keys.GetEnumerator
                                    While IndexEnum.MoveNext()
                                        Columns2 = Split(CStr(TooManyEnabled(IndexEnum.Current)), ";")
                                        For Each s2 In Columns2
                                            ' Example: members 0 and 1 both list table T. If
                                            ' column C of T belongs to member 0 only, a lacking
                                            ' member either resets BorderReached or sets
                                            ' TooManyOverall, and C is left out. If both members
                                            ' carry C, BorderReached stays True and C is added.
                                            If Not s2 = "" AndAlso String.Compare(s2.Trim(), TableName, True) = 0 Then
                                                If CType(EliminateColumns(IndexEnum.Current), HashSet(Of String)).Contains(ColName) Then
                                                    If TooManyOverall Then
                                                        Exit While
                                                    End If
                                                    BorderReached = True
                                                    Exit For
                                                Else
                                                    If BorderReached Then
                                                        BorderReached = False
                                                        Exit While
                                                    End If
                                                    TooManyOverall = True
                                                End If
                                            End If
                                        Next
                                    End While
                                    ' Because ColumnHash holds each name only once without regard
                                    ' to case, this Add cannot meet a duplicate key from this
                                    ' loop.
                                    If BorderReached Then
                                        ResultList.Add(ColName, ColName)
                                    End If
                                End If
                            Next
                        End If
                    Else
                        ' Each BOID at the last level is looked up, and IDs unknown to the
                        ' configuration are skipped through Exists.
                        LastLevelBOIDs = m_Portal.Cache.GetTranslationTree(Translation).GetLastLevelBOIDs()
                        For j = 0 To LastLevelBOIDs.GetUpperBound(0)
                            BOID = LastLevelBOIDs(j)
                            BOInfo2 = Nothing
                            If m_Portal.ConfigurationInfo.BusinessObjectInfos.Exists(BOID) Then
                                BOInfo2 = m_Portal.ConfigurationInfo.BusinessObjectInfos(BOID)
                            End If

                            If Not BOInfo2 Is Nothing Then
                                AddCachedFields(BOInfo2, ResultList, UnilingualTranslation)
                            End If
                        Next
                    End If
                Catch Ex As Exception
                    ' The error is traced, and the caller still gets whatever entries were added
                    ' before the exception.
                    TraceError(Ex)
                End Try
            End If

            Return ResultList
        End Function

        Friend Sub SetIDColumn(ByVal ColumnName As String)
            m_IDColumn = ColumnName
        End Sub

        ''' <summary>
        ''' Returns the icon from the column's prefix icon column for the given row. It returns
        ''' Nothing when there is no prefix column, no table, the row is out of range, or the prefix
        ''' column has no picture behaviour. Otherwise the raw field value is used as the key for
        ''' the key-based GetPicture overload.
        ''' </summary>
        Private Function GetPrefixPicture(ByVal ColHeader As TGHeaders.TGHeader, ByVal RowIndex As Integer) As Bitmap
            Dim PicturePrefixHeader As TGHeaders.TGHeader

            If ColHeader Is Nothing OrElse ColHeader.PrefixIconColumn Is Nothing Then
                Return Nothing
            End If

            If m_Table Is Nothing OrElse RowIndex < 0 OrElse RowIndex >= m_Table.RowCount Then
                Return Nothing
            End If

            PicturePrefixHeader = ColHeader.PrefixIconColumn
            If PicturePrefixHeader.m_PictureBehaviour = PictureBehaviour.None Then
                Return Nothing
            End If

            Return GetPicture(PicturePrefixHeader, m_Table.GetValue(RowIndex, PicturePrefixHeader.m_FieldIndex))
        End Function

        ''' <summary>
        ''' Returns the trimmed, formatted text of the column's postfix column for a row. It returns
        ''' empty when there is no postfix column, the row is out of range, or the postfix column
        ''' shows pictures, which is the reverse of the test in GetPrefixPicture.
        ''' </summary>
        Private Function GetPostfixText(ByVal ColHeader As TGHeaders.TGHeader, ByVal RowIndex As Integer) As String
            Dim Result As String
            Dim PostfixHeader As TGHeaders.TGHeader

            If ColHeader Is Nothing OrElse ColHeader.PostfixColumn Is Nothing Then
                Return ""
            End If

            If m_Table Is Nothing OrElse RowIndex < 0 OrElse RowIndex >= m_Table.RowCount Then
                Return ""
            End If

            Result = ""
            PostfixHeader = ColHeader.PostfixColumn
            If PostfixHeader.m_PictureBehaviour <> PictureBehaviour.None Then
                Return ""
            End If

            ' Appending "" turns a Nothing result into an empty string before Trim is called.
            Result = GetFormattedText(m_Table.GetValue(RowIndex, PostfixHeader.m_FieldIndex), PostfixHeader.ValueFormat) & ""

            Return Result.Trim()
        End Function

        ''' <summary>
        ''' Produces a cell's text. OLAP grids read the value from m_OLAPTable using the first
        ''' measure header. Other styles read m_Table at the row node's DataLink. When GetOriginText
        ''' is True and the column is related, the text is replaced by the source ID value or by its
        ''' translation.
        ''' </summary>
        Private Function GetText(ByVal VisibleColumn As TGHeaders.TGHeader, ByVal VisibleRow As TGHeaders.TGHeader, ByVal GetOriginText As Boolean, Optional ByVal ValueFormat As String = "", Optional ByVal UseFixDateFormat As Boolean = False) As String
            Dim Result As String
            Dim DisplayValue As String
            Dim IsDefaultDisplayed As Boolean
            Dim RowIndex As Integer
            Dim VisibleColumnDefinition As Column
            Dim VisibleColumnLinksToTable As Boolean
            Dim VisibleColumnLinksToPostfixName As Boolean
            Dim ActualIDColumn As Integer
            Dim ORIDGUID As Object
            Dim ID As Long
            Dim IDGUID As String
            Dim tmpColtype As DataTypeEnum

            Result = ""
            DisplayValue = ""

            Select Case m_Style

                Case StyleTypes.OLAP

                    ' zero values of children ?
                    IsDefaultDisplayed = m_OLAPShowZeroValues
                    ' Unless zero values are always shown, the default display flag passed to
                    ' GetDisplayValue is set only when the row node or the column node has
                    ' children.
                    If Not IsDefaultDisplayed Then
                        '   show values if any child exists
                        IsDefaultDisplayed = VisibleRow.m_Node.ChildCount > 0 OrElse
                            VisibleColumn.m_Node.ChildCount > 0
                    End If
                    ' Only m_MeasuresHeaders(0) is used, so at least one measure header must exist
                    ' here.
                    Result = m_OLAPTable.GetDisplayValue(VisibleRow.m_Node.Index,
                                            VisibleColumn.m_Node.Index,
                                            m_MeasuresHeaders(0).m_MeasureIndex,
                                            m_MeasuresHeaders(0).ValueFormat,
                                            IsDefaultDisplayed)

                Case Else
                    RowIndex = VisibleRow.m_Node.DataLink
                    ' A DataLink outside the table, such as a negative one on a node without a
                    ' data row, gives an empty cell.
                    If RowIndex < 0 OrElse RowIndex >= m_Table.RowCount Then
                        Return ""
                    End If
                    Dim VisibleColumnPostfix As Column = Nothing

                    VisibleColumnDefinition = m_Table.Columns.Column(VisibleColumn.m_FieldIndex)
                    VisibleColumnLinksToTable = False
                    VisibleColumnLinksToPostfixName = False
                    ' A ValueFormat argument overrides the column's own ValueFormat.
                    If ValueFormat = "" Then
                        DisplayValue = GetFormattedText(m_Table.GetValue(RowIndex, VisibleColumn.m_FieldIndex), VisibleColumn.ValueFormat, UseFixDateFormat:=UseFixDateFormat)
                    Else
                        DisplayValue = GetFormattedText(m_Table.GetValue(RowIndex, VisibleColumn.m_FieldIndex), ValueFormat, UseFixDateFormat:=UseFixDateFormat)
                    End If
                    ' The column counts as linking to the table only when it has text. When it is
                    ' empty, the postfix column's text is checked instead, and its column
                    ' definition is kept for choosing the ID column.
                    If DisplayValue <> "" Then
                        VisibleColumnLinksToTable = True
                    ElseIf Not VisibleColumn.PostfixColumn Is Nothing Then
                        VisibleColumnLinksToPostfixName = GetFormattedText(m_Table.GetValue(RowIndex, VisibleColumn.PostfixColumn.m_FieldIndex), VisibleColumn.PostfixColumn.ValueFormat, UseFixDateFormat:=UseFixDateFormat) <> ""
                        VisibleColumnPostfix = m_Table.Columns.Column(VisibleColumn.PostfixColumn.m_FieldIndex)
                    End If

                    If Not GetOriginText Then
                        Result = DisplayValue
                        Return Result
                    End If
                    ' The origin lookup is needed only for a related column with text, or for an
                    ' empty column whose postfix has text. Everything else returns the formatted
                    ' value.
                    If Not ((VisibleColumnLinksToTable AndAlso VisibleColumnDefinition.IsRelated) OrElse VisibleColumnLinksToPostfixName) Then
                        Result = DisplayValue
                        Return Result
                    End If
                    ' TranslatedFrom gives the index of the ID column that the visible column was
                    ' translated from. The postfix's source is used only when the postfix had text
                    ' and is itself related.
                    ActualIDColumn = VisibleColumnDefinition.TranslatedFrom
                    If VisibleColumnLinksToPostfixName AndAlso VisibleColumnPostfix.IsRelated Then
                        ActualIDColumn = VisibleColumnPostfix.TranslatedFrom
                    End If
                    ORIDGUID = m_Table.GetValue(RowIndex, ActualIDColumn)
                    ' A translation without a backslash shows the raw ID value. With a backslash,
                    ' integer IDs are translated through the tree, and string GUIDs are first
                    ' mapped to IDs. Example: ID 42 with translation "A\B" shows Translate(42). An
                    ' ID of 0 keeps the text formatted earlier.
                    If InStr(VisibleColumn.Translation, "\") <= 0 Then
                        DisplayValue = CStr(ORIDGUID)
                    Else
                        tmpColtype = m_Table.Columns.Column(ActualIDColumn).DataType
                        Select Case tmpColtype
                            Case DataTypeEnum.tLong, DataTypeEnum.tInteger
                                ID = CLng(ORIDGUID)
                                If ID <> 0 Then
                                    DisplayValue = CStr(m_Portal.Cache.GetTranslationTree(VisibleColumn.Translation).Translate(ID))
                                End If
                            Case DataTypeEnum.tString
                                IDGUID = CStr(ORIDGUID)
                                ID = m_Portal.ConfigurationInfo.GetIDFromGUID(IDGUID)
                                If ID <> 0 Then
                                    DisplayValue = CStr(m_Portal.Cache.GetTranslationTree(VisibleColumn.Translation).Translate(ID))
                                End If
                            Case Else
                                DisplayValue = CStr(ORIDGUID)
                        End Select
                    End If
                    Result = DisplayValue
            End Select
            Return Result
        End Function

        ''' <summary>
        ''' Turns a cell value into display text. A zero DateTime gives empty. With no format,
        ''' Booleans become "1" or "0" and other values are converted with CStr. With a format, the
        ''' steps are: OLAP period keywords, converting date-like values, picking a shorter date
        ''' pattern by width, optional-time handling and a fallback.
        ''' </summary>
        Friend Function GetFormattedText(ByVal s As Object, ByVal ValueFormat As String, Optional ByVal width As Integer = -1, Optional ByVal UseFixDateFormat As Boolean = False) As String
            Dim Result As String
            Dim lower As String
            Dim FixDate As DateTime
            Dim IsDateFormat As Boolean

            Result = ""

            If TypeOf s Is DateTime AndAlso CDate(s).Ticks = 0 Then
                Return Result
            End If

            If ValueFormat = "" Then
                If TypeOf s Is Boolean Then
                    If CBool(s) Then
                        Result = "1"
                    Else
                        Result = "0"
                    End If
                Else
                    Try
                        Result = CStr(s)
                    Catch
                    End Try
                End If
            Else
                ' The lower-cased copy is used only for keyword matching. Apart from the OLAP
                ' branch, the original ValueFormat is what gets passed to Format.
                lower = ValueFormat.ToLower(CultureInfo.InvariantCulture)
                Try
                    ' Only numeric OLAP values are handled here. Example: value 3 with format
                    ' "month" is formatted as 1 March 2000 with "MMMM", giving the month name. A
                    ' value above 12 makes the DateTime constructor throw; the error is traced and
                    ' formatting falls through. "weekday" is tested before "week" because it
                    ' contains "week".
                    If m_Style = StyleTypes.OLAP AndAlso IsNumeric(s) Then
                        If InStr(lower, "month") > 0 AndAlso CInt(s) > 0 Then
                            Return Format(New DateTime(2000, CInt(s), 1), Replace(lower, "month", "MMMM"))
                        End If
                        If InStr(lower, "weekday") > 0 Then
                            Return Format(s, Replace(lower, "weekday", GetCaptionByKey("Weekday")))
                        End If
                        If InStr(lower, "week") > 0 Then
                            Return Format(s, Replace(lower, "week", GetCaptionByKey("Week")))
                        End If
                        If InStr(lower, "quarter") > 0 Then
                            Return Format(s, Replace(lower, "quarter", GetCaptionByKey("Quarter")))
                        End If
                    End If
                Catch Ex As Exception
                    TraceError(Ex)
                End Try

                ' A non-DateTime value shown with a date format is converted first. Strings
                ' containing both a space and a dash go through the cache's date parser; anything
                ' IsDate accepts goes through CDate. A failed parse leaves the value unchanged.
                If Not TypeOf s Is DateTime Then
                    IsDateFormat = False
                    Select Case lower
                        ' A format counts as a date format if it is one of these names, equals
                        ' m_OptionalTime, or contains "yy".
                        Case "general date", "long date", "medium date", "short date", "long time", "medium time", "short time", "y", "m", m_OptionalTime.ToLower(CultureInfo.InvariantCulture)
                            IsDateFormat = True
                        Case Else
                            If InStr(lower, "yy") > 0 Then
                                IsDateFormat = True
                            End If
                    End Select
                    If IsDateFormat Then
                        If TypeOf s Is String AndAlso InStr(CStr(s), " ") > 0 AndAlso InStr(CStr(s), "-") > 0 Then
                            Try
                                s = m_Portal.Cache.GetDateFromCacheString(CStr(s))
                            Catch
                            End Try
                        ElseIf IsDate(s) Then
                            s = CDate(s)
                        End If
                    End If
                End If

                ' For "general date" and a given width, a shorter pattern is chosen. Example:
                ' width 100 with a 14:30 time gives "dd.MM.yyyy HH:mm", while width 45 gives
                ' "dd.MM.". Below 40 the format is left unchanged.
                If width >= 0 AndAlso TypeOf s Is DateTime Then
                    If lower = "" OrElse lower = "general date" Then
                        If width >= 110 Then
                            FixDate = CDate(s)
                            If FixDate.TimeOfDay.TotalSeconds = 0 Then
                                ValueFormat = "dd.MM.yyyy"
                            Else
                                ValueFormat = "dd.MM.yyyy HH:mm:ss"
                            End If
                        ElseIf width >= 95 Then
                            FixDate = CDate(s)
                            If FixDate.TimeOfDay.TotalSeconds = 0 Then
                                ValueFormat = "dd.MM.yyyy"
                            Else
                                ValueFormat = "dd.MM.yyyy HH:mm"
                            End If
                        ElseIf width >= 80 Then
                            FixDate = CDate(s)
                            If FixDate.TimeOfDay.TotalSeconds = 0 Then
                                ValueFormat = "dd.MM.yyyy"
                            Else
                                ValueFormat = "dd.MM.yy HH:mm"
                            End If
                        ElseIf width >= 60 Then
                            ValueFormat = "dd.MM.yyyy"
                        ElseIf width >= 50 Then
                            ValueFormat = "dd.MM.yy"
                        ElseIf width >= 40 Then
                            ValueFormat = "dd.MM."
                        End If
                    End If
                End If

                ' The optional-time format uses m_ShortTimeFormat. The result is blanked when it
                ' equals what that format produces for today's midnight time-of-day text, so
                ' values at midnight show nothing.
                If ValueFormat = m_OptionalTime Then
                    Result = Format(s, m_ShortTimeFormat)
                    FixDate = DateTime.Today
                    FixDate = FixDate.Date
                    If Format(FixDate.TimeOfDay.ToString(), m_ShortTimeFormat) = Result Then
                        Result = ""
                    End If
                Else
                    ' A fixed date format adds the weekday and drops the time for date-only
                    ' values. It replaces any pattern chosen from the width above.
                    If UseFixDateFormat AndAlso TypeOf s Is DateTime Then
                        FixDate = CDate(s)
                        If FixDate.TimeOfDay.Ticks = 0 Then
                            ValueFormat = "ddd dd.MM.yyyy"
                        Else
                            ValueFormat = "ddd dd.MM.yyyy HH:mm:ss"
                        End If
                    End If
                    Result = Format(s, ValueFormat)
                End If

                ' If Format hands back the pattern itself, the value did not fit the pattern, so
                ' the plain string conversion is used instead.
                If Result = ValueFormat Then
                    Try
                        Result = CStr(s)
                    Catch
                    End Try
                End If
            End If
            Return Result
        End Function

        ''' <summary>
        ''' Picks a cell picture through m_RowNodes at the row header's field index. Translate, and
        ''' TrueFalse with a translation prefix, use the display value as key, and any failure gives
        ''' Nothing. Plain TrueFalse uses the raw value. All other behaviours give Nothing.
        ''' </summary>
        Private Function GetPicture(ByVal ColHeader As TGHeaders.TGHeader, ByVal RowHeader As TGHeaders.TGHeader) As Bitmap
            Dim Result As Bitmap = Nothing

            If ColHeader.m_PictureBehaviour = PictureBehaviour.Translate OrElse
                    (ColHeader.m_TranslationPrefix <> "" AndAlso ColHeader.m_PictureBehaviour = PictureBehaviour.TrueFalse) Then
                Try
                    Result = GetPicture(ColHeader, m_Table.GetDisplayValue(m_RowNodes.Item(RowHeader.m_FieldIndex).DataLink, ColHeader.m_FieldIndex))
                Catch
                End Try
            ElseIf ColHeader.m_PictureBehaviour = PictureBehaviour.TrueFalse Then
                Result = GetPicture(ColHeader, m_Table.GetValue(m_RowNodes.Item(RowHeader.m_FieldIndex).DataLink, ColHeader.m_FieldIndex))
            End If

            Return Result
        End Function

        ''' <summary>
        ''' A TrueFalse column with a translation prefix is treated as Translate. TrueFalse checks
        ''' the value against the column's data type and returns m_PicTrue or m_PicFalse. Translate
        ''' looks up the key as a string in m_TranslatedPics first, then in the portal images. A
        ''' Nothing key or an exception gives Nothing.
        ''' </summary>
        Private Function GetPicture(ByVal ColHeader As TGHeaders.TGHeader, ByVal PictureKey As Object) As Bitmap
            Dim Result As Bitmap
            Dim TmpPictureBehaviour As PictureBehaviour
            Dim PictureKeyN As String = ""
            Result = Nothing
            TmpPictureBehaviour = ColHeader.m_PictureBehaviour

            If ColHeader.m_TranslationPrefix <> "" AndAlso TmpPictureBehaviour = PictureBehaviour.TrueFalse Then
                TmpPictureBehaviour = PictureBehaviour.Translate
            End If

            Select Case TmpPictureBehaviour
                Case PictureBehaviour.TrueFalse
                    If IsValueTrue(m_Table.Columns.Column(ColHeader.m_FieldIndex).DataType, PictureKey) Then
                        Result = m_PicTrue
                    Else
                        Result = m_PicFalse
                    End If

                Case PictureBehaviour.Translate
                    Try
                        If Not PictureKey Is Nothing Then
                            PictureKeyN = CStr(PictureKey)
                            If m_TranslatedPics.ContainsKey(PictureKeyN) Then
                                Result = m_TranslatedPics(PictureKeyN)
                            Else
                                Result = m_Portal.Images.GetImage(PictureKeyN)
                            End If
                        End If
                    Catch
                    End Try

                Case Else
                    Result = Nothing

            End Select

            Return Result
        End Function

        ''' <summary>
        ''' Uses the header's own picture key with the same two-step lookup as the Translate case.
        ''' An empty key gives Nothing.
        ''' </summary>
        Private Function GetPictureForHeader(ByVal ColHeader As TGHeaders.TGHeader) As Bitmap
            Dim PictureKeyN As String

            If ColHeader.m_PictureKey <> "" Then
                PictureKeyN = ColHeader.m_PictureKey
                If m_TranslatedPics.ContainsKey(PictureKeyN) Then
                    Return m_TranslatedPics(PictureKeyN)
                Else
                    Return m_Portal.Images.GetImage(PictureKeyN)
                End If
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the ID behind a related cell. It returns 0 when the row is out of range, the
        ''' column is not related, or nothing can be resolved.
        ''' </summary>
        Private Function GetID(ByVal VisibleColumn As TGHeaders.TGHeader, ByVal VisibleRow As TGHeaders.TGHeader, Optional ByVal IDListPosition As Integer = -1) As Long
            Dim Result As Long
            Dim RowIndex As Integer

            RowIndex = VisibleRow.m_Node.DataLink
            If RowIndex < 0 OrElse RowIndex >= m_Table.RowCount Then
                Return 0
            End If

            Result = 0
            If m_Table.Columns.Column(VisibleColumn.m_FieldIndex).IsRelated Then
                Dim ActualIDColumn As Integer
                ActualIDColumn = m_Table.Columns.Column(VisibleColumn.m_FieldIndex).TranslatedFrom
                Dim ORIDGUID As Object
                ORIDGUID = m_Table.GetValue(RowIndex, ActualIDColumn)
                ' IDListPosition picks one entry from a comma-separated ID list. Example: "5,9,12"
                ' at position 1 gives "9". A position beyond the list throws, and the exception is
                ' not caught here.
                If Not IDListPosition = -1 Then
                    ORIDGUID = Split(CStr(ORIDGUID), ",")(IDListPosition)
                End If

                ' translation universal ?
                If InStr(VisibleColumn.Translation, "\") <= 0 Then
                    ' Without a backslash, a non-numeric value leaves the result at 0.
                    If IsNumeric(ORIDGUID) Then
                        Return CLng(ORIDGUID)
                    End If
                Else
                    Select Case m_Table.Columns.Column(ActualIDColumn).DataType
                        Case DataTypeEnum.tString
                            Dim IDGUID As String = CStr(ORIDGUID)
                            Dim ID As Long
                            ID = m_Portal.ConfigurationInfo.GetIDFromGUID(IDGUID)
                            If Not ID = 0 Then
                                Result = m_Portal.Cache.GetTranslationTree(VisibleColumn.Translation).Translate(ID)
                            End If
                        Case DataTypeEnum.tLong, DataTypeEnum.tInteger
                            Dim ID As Long = CLng(ORIDGUID)
                            If Not ID = 0 Then
                                Result = m_Portal.Cache.GetTranslationTree(VisibleColumn.Translation).Translate(ID)
                            End If
                    End Select
                End If
            End If
            Return Result
        End Function

        ''' <summary>
        ''' Recognises ID list columns by a name ending in "_idlist", compared without regard to
        ''' case.
        ''' </summary>
        Private Function IsIDList(ByVal ColumnName As String) As Boolean
            Return ColumnName.EndsWith("_idlist", StringComparison.InvariantCultureIgnoreCase)
        End Function

        ''' <summary>
        ''' Lays the "; "-separated entries out from StartPos, giving each entry its text width plus
        ''' a 2-pixel gap. It returns the ID at the index of the entry that holds ClickedX. This
        ''' index lines up with the comma-separated positions that GetID reads.
        ''' </summary>
        Private Function GetListIDAt(ByVal ClickedX As Integer, ByVal VisibleColumn As TGHeaders.TGHeader, ByVal VisibleRow As TGHeaders.TGHeader, ByVal Text As String, ByVal StartPos As Integer, ByVal TextWidth As Integer) As Long
            Dim Found As Integer
            Dim StartPixel As Integer
            Dim values() As String
            Dim s As String
            Dim sWidth As Integer

            Found = 0
            StartPixel = StartPos

            values = Split(Text, "; ")
            For i = 0 To values.GetUpperBound(0)
                s = values(i).Trim()
                sWidth = GetTextWidth(VisibleColumn, VisibleRow, s)
                ' Both bounds are excluded. Example: StartPos 10 with widths 30 and 40 gives spans
                ' 10–40 and 42–82. A click at 50 picks index 1, while 40 or 41 matches nothing and
                ' falls back to index 0.
                If ClickedX > StartPixel AndAlso ClickedX < (StartPixel + sWidth) Then
                    Found = i
                    Exit For
                Else
                    StartPixel += sWidth + 2
                End If
            Next

            Return GetID(VisibleColumn, VisibleRow, Found)
        End Function
    End Class

End Namespace
