Imports OblaTec.BW2Browser.Infos
Imports System.Text
Imports OblaTec.BW2Browser.BusinessObjects

Partial Public Class Cache
    Implements IDisposable
    ''' <summary>
    ''' One cached row. ID is the item ID, BOID the ID of its business object, and Values holds the
    ''' cached property texts. Values are stored in the same order as that business object's
    ''' m_CachedProperties, so an index from GetCacheFieldIndex addresses Values directly. Because
    ''' this is a Structure, each read from a Hashtable yields a copy. Changing a copy's fields does
    ''' not reach the stored entry unless it is written back.
    ''' </summary>
    Friend Structure CacheItem
        Public ID As Int64
        Public BOID As Int64
        Public GUID As String
        Public Values() As String
    End Structure

    ''' <summary>
    ''' Default value with ID = 0. Lookups return it for unknown GUIDs, and callers treat ID = 0 as
    ''' "not cached". A missing key in m_IDs converts to the same default value.
    ''' </summary>
    Private Shared EmptyCacheItem As CacheItem
    ''' <summary>
    ''' Its ASCII bytes drive the XOR mask in FastEncrypt. SaveFile also passes it to the
    ''' CryptoProvider when CacheVersion is 3.
    ''' </summary>
    Private Shared cryptokey As String = "CACHE_KEY_PLACEHOLDER"

    ''' <summary>
    ''' Declared WithEvents so that app_ItemDelete receives the application's ItemDelete event and
    ''' evicts the deleted item.
    ''' </summary>
    Private WithEvents m_app As Application
    ''' <summary>
    ''' Item ID to CacheItem, the primary store. Every other index in this class is kept consistent
    ''' with it.
    ''' </summary>
    Friend m_IDs As New Collections.Hashtable
    ''' <summary>
    ''' Item GUID string to item ID. Only AddInternal fills it, so items added through Add can be
    ''' found by ID but not by GUID. Remove and RemoveByBOID find entries here by scanning the
    ''' values.
    ''' </summary>
    Friend m_GUIDs As New Collections.Hashtable
    Friend m_Portal As Portal
    ''' <summary>
    ''' Written as the first Int64 of the cache file and restored by LoadFile. It is reset to -1
    ''' whenever loading fails, so -1 means no valid file state.
    ''' </summary>
    Private m_MaxVersion As Int64 = -1
    Private CacheVersion As Integer = RequiredCacheVersion
    ''' <summary>
    ''' SaveFile writes CacheVersion into the header, and LoadFile rejects any file whose stored
    ''' version is lower than this. Raising it therefore invalidates every existing cache file. With
    ''' 17, SaveFile takes the FastEncrypt branch.
    ''' </summary>
    Private Const RequiredCacheVersion As Integer = 17
    Private m_LastSaveTime As Date
    ''' <summary>
    ''' Ticks read from the end of the cache file. They must match the portal's last recover date,
    ''' otherwise the file is discarded.
    ''' </summary>
    Private RestoreDate As System.DateTime
    ''' <summary>
    ''' BOID to SortedList whose keys are the item IDs of that business object; the values are
    ''' unused. The sorted keys give GetCachedIDs its ascending order.
    ''' </summary>
    Private m_ByBOID As New System.Collections.Hashtable
    ''' <summary>
    ''' Item ID to a Hashtable that maps a lowercase "language.format" key, for example "03.medium",
    ''' to text resolved for a language other than the user's own. Add, AddInternal, Remove and
    ''' RemoveByBOID drop an item's entry so that stale text is not served.
    ''' </summary>
    Private m_genericCache As New Collections.Hashtable
    ''' <summary>
    ''' Empties and releases the ID and GUID maps and drops the application and portal references.
    ''' Any later call that touches m_IDs or m_Portal fails with a null reference.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Me.m_IDs.Clear()
        Me.m_GUIDs.Clear()
        Me.m_IDs = Nothing
        Me.m_GUIDs = Nothing
        Me.m_app = Nothing
        Me.m_Portal = Nothing
    End Sub
    ''' <summary>
    ''' Assigning m_app here also hooks the WithEvents handler to the portal's application.
    ''' </summary>
    Friend Sub New(ByVal Portal As Portal)
        Me.m_Portal = Portal
        Me.m_app = Me.m_Portal.Application
    End Sub
    ''' <summary>
    ''' Reads the text in the given format and parses it with GetDateFromCacheString. Anything that
    ''' does not parse comes back as Date.MinValue.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Public Function GetItemDate(ByVal ID As Int64, ByVal Format As String) As System.DateTime
        Dim s As String = GetItemText(ID, Format)
        Return GetDateFromCacheString(s)
    End Function
    ''' <summary>
    ''' Accepts only the four listed patterns (dash or dotted dates, each with or without a 24-hour
    ''' time) under the invariant culture, with surrounding whitespace allowed. Any parse failure,
    ''' including empty or Nothing input, is caught and returns Date.MinValue.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Public Function GetDateFromCacheString(ByVal s As String) As Date
        Try
            Dim DateFormats() As String = New String() {"yyyy-MM-dd HH:mm:ss", "dd.MM.yyyy HH:mm:ss", "yyyy-MM-dd", "dd.MM.yyyy"}
            Dim dvalue As Date = Date.ParseExact(s, DateFormats, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AllowWhiteSpaces)
            GetDateFromCacheString = dvalue
        Catch
            Return Date.MinValue
        End Try
    End Function
    ''' <summary>
    ''' Empty text gives 0. Otherwise commas become dots before an invariant parse, so "1,5" yields
    ''' 1.5. Text that still does not parse throws, because the parse is not wrapped in a Try.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Public Function GetItemDecimal(ByVal ID As Int64, ByVal Format As String) As Decimal
        Dim s As String
        s = GetItemText(ID, Format)
        If s = "" Then
            GetItemDecimal = 0
        Else
            s = Replace(s, ",", ".")
            Return Decimal.Parse(s, System.Globalization.NumberFormatInfo.InvariantInfo)
        End If
    End Function
    ''' <summary>
    ''' Returns Int64 but converts with CInt. Values outside the Int32 range raise an
    ''' OverflowException, and non-numeric text raises an InvalidCastException. ID 0 and empty text
    ''' both give 0 without a lookup error.
    ''' </summary>
    Public Function GetItemInt32(ByVal ID As Int64, ByVal Format As String) As Int64
        If ID = 0 Then Return 0
        Dim s As String
        s = GetItemText(ID, Format)
        If s = "" Then
            Return 0
        Else
            Return CInt(s)
        End If
    End Function
    ''' <summary>
    ''' Returns False, leaving result untouched, only for ID 0 or unparsable text. Empty text counts
    ''' as success with result 0.
    ''' </summary>
    Public Function TryGetItemInt32(ByVal id As Long, ByVal format As String, <System.Runtime.InteropServices.Out> ByRef result As Integer) As Boolean
        If id = 0 Then Return False
        Dim s As String = GetItemText(id, format)
        If String.IsNullOrEmpty(s) Then
            result = 0
            Return True
        End If
        Return Int32.TryParse(s, result)
    End Function
    ''' <summary>
    ''' "" and "0" are False and "1" is True. Any other number, for example "2", is also False here,
    ''' unlike TryGetItemBoolean. Other text goes to CBool, which accepts "True"/"False" and throws
    ''' for anything else.
    ''' </summary>
    Public Function GetItemBoolean(ByVal ID As Int64, ByVal Format As String) As Boolean
        'Conversion into BOOLEAN true/false
        Dim s As String
        s = GetItemText(ID, Format)
        If s = "" OrElse s = "0" Then
            Return False
        ElseIf s = "1" Then
            Return True
        ElseIf IsNumeric(s) Then
            Return False
        Else
            'boolean string
            Return CBool(s)
        End If
    End Function
    ''' <summary>
    ''' Empty text counts as success with False. Any integer greater than zero is True, so "2" gives
    ''' True and "-1" gives False. Other text must parse with Boolean.TryParse, otherwise the method
    ''' returns False.
    ''' </summary>
    Public Function TryGetItemBoolean(ByVal id As Long, ByVal format As String, ByRef result As Boolean) As Boolean
        If id = 0 Then Return False
        Dim s As String = GetItemText(id, format)
        If String.IsNullOrEmpty(s) Then
            result = False
            Return True
        End If
        Dim int32_result As Integer = 0
        If Int32.TryParse(s, int32_result) Then
            result = int32_result > 0
            Return True
        End If
        Return Boolean.TryParse(s, result)
    End Function
    ''' <summary>
    ''' CLng conversion: empty text or ID 0 gives 0, and non-numeric text throws.
    ''' </summary>
    Public Function GetItemID(ByVal ID As Int64, ByVal Format As String) As Int64
        If ID = 0 Then Return 0
        Dim s As String
        s = GetItemText(ID, Format)
        If s = "" Then
            Return 0
        Else
            Return CLng(s)
        End If
    End Function
    ''' <summary>
    ''' Returning Nothing from a Boolean function yields False, so ID 0 reports failure like the
    ''' other Try methods. Empty text is success with 0.
    ''' </summary>
    Public Function TryGetItemID(ByVal id As Long, ByVal format As String, ByRef result As Long) As Boolean
        If id = 0 Then Return Nothing
        Dim s As String = GetItemText(id, format)
        If String.IsNullOrEmpty(s) Then
            result = 0
            Return True
        End If
        Return Int64.TryParse(s, result)
    End Function
    ''' <summary>
    ''' Unknown IDs yield the empty CacheItem, whose ID is 0, so the result is 0.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Public Function GetItemBOID(ByVal ID As Int64) As Int64
        Dim ci As CacheItem
        ci = GetCacheItem(ID)
        If ci.ID = 0 Then Return 0
        Return ci.BOID
    End Function
    ''' <summary>
    ''' Looks up the GUID of the item's business object through the portal. If the portal reports
    ''' "item not found" as an ArgumentException, the item is evicted from the portal's cache and ""
    ''' is returned. Other exceptions propagate.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Public Function GetItemBOGUID(ByVal ID As Int64) As String
        Dim ci As CacheItem
        ci = Me.m_IDs.Item(ID)

        If ci.ID = 0 Then Return ""
        Try
            Return m_Portal.GetItemGUIDbyID(ci.BOID)
        Catch ex As ArgumentException When ex.Message = "item not found"
            m_Portal.Cache.Remove(ID)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Same as the three-argument overload, with caption keys left untranslated.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Public Function GetItemTextFormatted(ByVal ID As Int64, ByVal Format As String) As String
        Return GetItemTextFormatted(ID, Format, False)
    End Function
    ''' <summary>
    ''' Applies an arbitrary "[{field}]" template through the item's BusinessObjectInfo. An uncached
    ''' nonzero ID comes back as its own number, for example 42 gives "42", and ID 0 gives "". If
    ''' the BOID has no BusinessObjectInfo, the function ends without a Return and yields Nothing.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Public Function GetItemTextFormatted(ByVal ID As Int64, ByVal Format As String, ByVal TranslateCaptionKeys As Boolean) As String
        Dim ci As CacheItem
        ci = Me.m_IDs.Item(ID)
        If ci.ID = 0 Then
            If ID <> 0 Then
                Return CStr(ID)
            Else
                Return ""
            End If
        End If
        Dim bi As BusinessObjectInfo
        bi = Me.m_Portal.ConfigurationInfo.BusinessObjectInfos(ci.BOID)
        If bi IsNot Nothing Then Return bi.TranslateCache(ci, Format, TranslateCaptionKeys)
    End Function
    ''' <summary>
    ''' Dispatches on the lowercase format name: "" means medium. Any other value is treated as a
    ''' template and translated with caption keys on. A Nothing format throws on the ToLower call.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Public Function GetItemText(ByVal ID As Int64, ByVal Format As String) As String
        Select Case Format.ToLower(System.Globalization.CultureInfo.InvariantCulture)
            Case "short" : Return GetItemTextShort(ID)
            Case "medium", "" : Return GetItemTextMedium(ID)
            Case "long" : Return GetItemTextLong(ID)
            Case "dropdown" : Return GetItemTextDropDown(ID)
            Case "picturename" : Return GetItemTextPictureName(ID)
            Case Else
                Return GetItemTextFormatted(ID, Format, True)
        End Select
    End Function

    ''' <summary>
    ''' Resolves text in another language. If LanguageNo is not positive or equals the user's first
    ''' real language, the normal cached text is used. Otherwise the result comes from the cache
    ''' when every requested field is cached in that language, or from a direct SQL query. SQL
    ''' results are memoized in m_genericCache per item and "language.format" key.
    ''' </summary>
    Public Function GetItemText(ByVal LanguageNo As Integer, ByVal itemID As Int64, ByVal format As String) As String
        Dim cacheString As String
        Dim bosFromField As String
        Dim tabFromField As String
        Dim qryfieldList As String
        Dim qry As String
        Dim originalFormat As String = format
        Dim requestedLanguage As Integer = LanguageNo
        ' If RealUser fails, requestedLanguage keeps LanguageNo. The test below then routes the
        ' call to the plain single-language path.
        Try
            requestedLanguage = m_Portal.RealUser(0)
        Catch ex As Exception
        End Try
        If LanguageNo <= 0 OrElse requestedLanguage = LanguageNo Then
            Return GetItemText(itemID, format)
        End If
        'get cache
        Dim sLang As String = LanguageNo.ToString("00")
        Dim cacheKey As Int64 = itemID
        Dim fieldKey As String = sLang & "." & format
        fieldKey = fieldKey.ToLower(System.Globalization.CultureInfo.InvariantCulture)

        ' A memo hit returns immediately, so repeated foreign-language lookups avoid both the
        ' template work and the SQL query.
        Dim langCache As Collections.Hashtable = CType(m_genericCache.Item(cacheKey), System.Collections.Hashtable)
        If Not langCache Is Nothing Then
            Dim cachedString As String = CStr(langCache.Item(fieldKey))
            If Not cachedString Is Nothing Then Return cachedString
        End If
        Dim ci As CacheItem = GetCacheItem(itemID)
        ' An unknown item or a business object without cached properties returns cacheString,
        ' which is never assigned, so the result is Nothing.
        If ci.BOID = 0 Then Return cacheString
        Dim bi As BusinessObjectInfo = m_Portal.ConfigurationInfo.BusinessObjectInfos(ci.BOID)

        If bi.CachedProperties = "" Then Return cacheString

        'Check if cache has all fields requested
        format = bi.GetCacheFormat(format)
        ' Fills the current-language placeholder in the template with the requested language code,
        ' case-insensitively.
        format = Replace(format, "[{currentlanguage}]", sLang, , , CompareMethod.Text)
        ' The cached-property list is wrapped in semicolons so that names can be matched as
        ' ";name;". Its placeholder is filled with the user's own language, because the stored
        ' values were built for that language.
        Dim availableCacheFields As String = Replace(";" & bi.CachedProperties.ToLower(System.Globalization.CultureInfo.InvariantCulture) & ";", "[{currentlanguage}];", requestedLanguage.ToString("00"))
        ' Example: "[{a_name_03}] ([{a_code}])" splits into "", "a_name_03}] (" and "a_code}])".
        ' The loop takes "a_name_03" and "a_code" into property_names(0) and (1), leaving the last
        ' slot empty.
        Dim requestedCacheFields() As String = Split(format, "[{")
        Dim property_names(requestedCacheFields.GetUpperBound(0)) As String

        For nr As Integer = 1 To requestedCacheFields.GetUpperBound(0)
            Dim ix As Integer = requestedCacheFields(nr).IndexOf("}]")
            If ix >= 0 Then
                property_names(nr - 1) =
                    requestedCacheFields(nr).Substring(0, ix)
                requestedCacheFields(nr) =
                    requestedCacheFields(nr).Substring(ix + 2)
            End If
        Next
        Dim UseCacheDB As Boolean = True
        ' The upper bound minus one skips the final slot of property_names, which the loop above
        ' never fills.
        For x As Integer = 0 To property_names.GetUpperBound(0) - 1
            If availableCacheFields.IndexOf(";" & property_names(x) & ";", StringComparison.InvariantCultureIgnoreCase) < 0 Then
                UseCacheDB = False
                Exit For
            End If
        Next
        ' All requested fields exist in the cache, so the stored values are formatted with the
        ' foreign language code and no query is needed.
        If UseCacheDB Then
            Return bi.TranslateCacheByLanguageInternal(ci, format, True, sLang)
        End If

        Dim s As String = format
        ' InStr positions are 1-based. For "[{ab}]", ix1 = 1 and ix2 = 5, so the Substring below
        ' takes two characters from index 2 and yields "ab".
        Dim ix1 As Integer = InStr(s, "[{", CompareMethod.Binary)
        If ix1 > 0 Then
            Dim ix2 As Integer = InStr(ix1, s, "}]")
            If ix2 > ix1 Then
                Dim fields As New Collections.Hashtable
                Dim FullFieldName As String
                Dim fieldNames As String
                Dim LastStartsWith As String
                Dim values As New System.Collections.Hashtable

                Do While ix2 >= ix1
                    FullFieldName = s.Substring(ix1 + 1, ix2 - ix1 - 2)
                    If FullFieldName.Trim <> "" Then
                        ' The table prefix is the text before the first underscore, plus "_", for
                        ' example "test1_name_nl" gives "test1_". fields collects a comma list of
                        ' names per prefix, and values prevents a name from being listed twice.
                        fieldNames = Split(FullFieldName, "_")(0) & "_"
                        If fieldNames <> "" Then
                            If Not values.ContainsKey(FullFieldName.ToLower(System.Globalization.CultureInfo.InvariantCulture)) Then
                                values.Add(FullFieldName.ToLower(System.Globalization.CultureInfo.InvariantCulture), FullFieldName.ToLower(System.Globalization.CultureInfo.InvariantCulture))
                                If Not fields.ContainsKey(fieldNames) Then
                                    fields.Add(fieldNames, FullFieldName)
                                Else
                                    fields.Item(fieldNames) = CStr(fields.Item(fieldNames)) & ", " & FullFieldName
                                End If
                            End If
                        End If
                    End If

                    ' Placeholders are lowercased in the template so that they match the
                    ' lowercased column names used when the query results are substituted.
                    s = Replace(s, "[{" & FullFieldName & "}]", "[{" & FullFieldName.ToLower(System.Globalization.CultureInfo.InvariantCulture) & "}]")

                    ix1 = InStr(ix2, s, "[{")
                    If ix1 > 0 Then
                        ix2 = InStr(ix1, s, "}]")
                    Else
                        ix2 = -1
                    End If
                Loop

                Dim de As DictionaryEntry
                Dim tab As String

                ' Builds one SELECT: the first prefix supplies its ID column and the FROM table,
                ' and each further prefix is inner-joined on the previous table's prefix ID equal
                ' to its own prefix ID. Hashtable enumeration order decides which prefix comes
                ' first, and so which ID column the WHERE clause filters.
                For Each de In fields
                    fieldNames = CStr(de.Key)
                    If bosFromField = "" Then
                        bosFromField = fieldNames & "ID, " & CStr(de.Value)
                        tabFromField = fieldNames & "ID"
                    Else
                        bosFromField = bosFromField & ", " & CStr(de.Value)
                    End If
                    tab = m_Portal.ConfigurationInfo.GetTableFromPrefix(fieldNames)
                    If qryfieldList = "" Then
                        qry = " FROM " & tab
                    Else
                        qry = qry & " INNER JOIN " & tab & " ON " & qryfieldList & "." & LastStartsWith & "ID = " & tab & "." & fieldNames & "ID"
                    End If
                    qryfieldList = tab
                    LastStartsWith = fieldNames
                Next
                If bosFromField <> "" AndAlso qry <> "" Then
                    ' For a single prefix "test1_" and item 7 this becomes "SELECT test1_ID,
                    ' test1_name_nl FROM <table> WHERE test1_ID = 7".
                    FullFieldName = "SELECT " & bosFromField & qry & " WHERE " & tabFromField & " = " & itemID
                    Dim t As Tools.Table = m_Portal.GetTableNoCacheUpdate(FullFieldName)
                    ' Exactly one row fills each placeholder from its column. Zero rows blank
                    ' every placeholder. Any other row count leaves the template's placeholders in
                    ' place.
                    If t.RowCount = 1 Then
                        For ixCC As Integer = 0 To t.Columns.Count - 1
                            Dim v As String = CStr(t.GetValue(0, ixCC))
                            ' With a single prefix, an empty column abandons the query result. The
                            ' whole text is taken from the cached values with the original format
                            ' instead, and the gap is logged.
                            If v = "" AndAlso fields.Count = 1 Then
                                v = bi.TranslateCacheInternal(ci, originalFormat, True)
                                s = v
                                m_Portal.Trace.Log("Cache data missing: " & t.Columns.Column(ixCC).Name & " is empty for ID=" & itemID & " using default in format string: " & v, Nothing)
                                Exit For
                            End If
                            s = Replace(s, "[{" & t.Columns.Column(ixCC).Name.ToLower(System.Globalization.CultureInfo.InvariantCulture) & "}]", v)
                        Next
                    ElseIf t.RowCount = 0 Then
                        For Each de In fields
                            FullFieldName = CStr(de.Value)
                            s = Replace(s, "[{" & FullFieldName.ToLower(System.Globalization.CultureInfo.InvariantCulture) & "}]", "")
                        Next
                    End If
                End If
            End If

            ' Only results that went through the placeholder scan are memoized. A template without
            ' "[{" skips this block, and the function yields Nothing.
            If langCache Is Nothing Then
                langCache = New Collections.Hashtable
                m_genericCache.Item(cacheKey) = langCache
            End If

            langCache.Item(fieldKey) = s
            Return s
        End If
    End Function


    <System.Diagnostics.DebuggerStepThrough()> Friend Function GetItemText(ByVal CI As CacheItem, ByVal BI As BusinessObjectInfo, ByVal Format As String) As String
        Return BI.TranslateCache(CI, Format, True)
    End Function
    ''' <summary>
    ''' Returns the current caption for Key. It falls back to Key itself when the translation is
    ''' empty or NO_TRANSLATION_FOUND. An empty key gives "".
    ''' </summary>
    Private Function GetCaptionKey(ByVal Key As String, ByVal SolutionGUID As String) As String
        Dim s As String
        s = ""
        If Key <> "" Then
            s = Me.m_Portal.m_TranslationCache.GetFieldCurrentCaption(Key, SolutionGUID)
            If s = "" OrElse s = TranslationCache.NO_TRANSLATION_FOUND Then
                s = Key
            End If
        End If
        Return s
    End Function
    ''' <summary>
    ''' Uses the first non-empty default format in the order dropdown, long, medium, short. Missing
    ''' items are handled as in the formatted lookup.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Public Function GetItemTextDropDown(ByVal ID As Int64) As String
        Dim ci As CacheItem
        ci = Me.m_IDs.Item(ID)
        If ci.ID = 0 Then
            If ID <> 0 Then
                Return CStr(ID)
            Else
                Return ""
            End If
        End If
        Dim bi As BusinessObjectInfo
        bi = Me.m_Portal.ConfigurationInfo.BusinessObjectInfos(ci.BOID)
        If bi IsNot Nothing Then
            Dim s As String
            s = bi.CacheDefaultFormatDropDown
            If s = "" Then s = bi.CacheDefaultFormatLong
            If s = "" Then s = bi.CacheDefaultFormatMedium
            If s = "" Then s = bi.CacheDefaultFormatShort
            Return bi.TranslateCache(ci, s, True)
        End If
    End Function
    <System.Diagnostics.DebuggerStepThrough()> Public Function GetItemTextLong(ByVal ID As Int64) As String
        Dim ci As CacheItem
        ci = Me.m_IDs.Item(ID)
        If ci.ID = 0 Then
            If ID <> 0 Then
                Return CStr(ID)
            Else
                Return ""
            End If
        End If
        Dim bi As BusinessObjectInfo
        bi = Me.m_Portal.ConfigurationInfo.BusinessObjectInfos(ci.BOID)
        If bi IsNot Nothing Then Return bi.TranslateCache(ci, bi.CacheDefaultFormatLong, True)
    End Function

    <System.Diagnostics.DebuggerStepThrough()> Public Function GetItemTextMedium(ByVal ID As Int64) As String
        Dim ci As CacheItem
        ci = Me.m_IDs.Item(ID)
        If ci.ID = 0 Then
            If ID <> 0 Then
                Return CStr(ID)
            Else
                Return ""
            End If
        End If
        Dim bi As BusinessObjectInfo
        bi = Me.m_Portal.ConfigurationInfo.BusinessObjectInfos(ci.BOID)
        If bi IsNot Nothing Then Return bi.TranslateCache(ci, bi.CacheDefaultFormatMedium, True)
    End Function
    <System.Diagnostics.DebuggerStepThrough()> Public Function GetItemTextShort(ByVal ID As Int64) As String
        Dim ci As CacheItem
        ci = Me.m_IDs.Item(ID)
        If ci.ID = 0 Then
            If ID <> 0 Then
                Return CStr(ID)
            Else
                Return ""
            End If
        End If
        Dim bi As BusinessObjectInfo
        bi = Me.m_Portal.ConfigurationInfo.BusinessObjectInfos(ci.BOID)
        If bi IsNot Nothing Then Return bi.TranslateCache(ci, bi.CacheDefaultFormatShort, True)
    End Function
    ''' <summary>
    ''' Unlike the other text presets, an uncached item gives "" rather than its ID.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Public Function GetItemTextPictureName(ByVal ID As Int64) As String
        Dim ci As CacheItem
        ci = Me.m_IDs.Item(ID)
        If ci.ID = 0 Then
            Return ""
        End If
        Dim bi As BusinessObjectInfo
        bi = Me.m_Portal.ConfigurationInfo.BusinessObjectInfos(ci.BOID)
        If bi IsNot Nothing Then Return bi.TranslateCache(ci, "PictureName", True)
    End Function
    ''' <summary>
    ''' A GUID already held in the item is returned directly. Otherwise it is formatted from the
    ''' cached Item_Guid field. If the template comes back unchanged, that field is not cached and
    ''' "" is returned.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Public Function GetItemGuid(ByVal ID As Int64) As String
        Dim ci As CacheItem
        ci = Me.m_IDs.Item(ID)
        If ci.ID = 0 Then
            Return ""
        Else
            If ci.GUID Is Nothing Then
                Dim bi As BusinessObjectInfo
                bi = Me.m_Portal.ConfigurationInfo.BusinessObjectInfos(ci.BOID)
                If bi IsNot Nothing Then
                    ci.GUID = bi.TranslateCache(ci, "[{Item_Guid}]", True)
                    If ci.GUID = "[{Item_Guid}]" Then ci.GUID = ""
                End If
            End If
            Return ci.GUID
        End If
    End Function
    ''' <summary>
    ''' Missing IDs convert to a default CacheItem with ID 0 and Values Nothing.
    ''' </summary>
    Friend Function GetCacheItem(ByVal ID As Int64) As CacheItem
        Return CType(Me.m_IDs.Item(ID), CacheItem)
    End Function
    ''' <summary>
    ''' An unknown GUID gives Nothing from the table, and CLng turns that into 0, so EmptyCacheItem
    ''' is returned.
    ''' </summary>
    Friend Function GetCacheItem(ByVal Guid As String) As CacheItem
        Dim ID As Int64
        ID = CLng(Me.m_GUIDs.Item(Guid))
        If ID = 0 Then
            Return EmptyCacheItem
        Else
            Return CType(Me.m_IDs.Item(ID), CacheItem)
        End If
    End Function
    ''' <summary>
    ''' Values are in m_CachedProperties order. An uncached ID gives Nothing.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Public Function GetCachedValues(ByVal itemID As Int64) As String()
        Return GetCacheItem(itemID).Values
    End Function
    ''' <summary>
    ''' Throws ArgumentException when the item is not cached or its business object does not cache
    ''' the named field. The field match ignores case.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Public Function GetCachedValue(ByVal itemID As Int64, ByVal fieldName As String) As String
        If Not IsCached(itemID) Then Throw New ArgumentException(String.Format("Item [{0}] is not cached!", itemID))
        Dim fix As Integer
        fix = GetCacheFieldIndex(GetItemBOID(itemID), fieldName)
        If fix = -1 Then Throw New ArgumentException(String.Format("Field [{0}] is not cached for item [{1}]!", fieldName, itemID))
        Return GetCacheItem(itemID).Values(fix)
    End Function
    ''' <summary>
    ''' For a group BOID, the members' ID lists are merged into one SortedList, so IDs shared by
    ''' members appear once and in ascending order. An unknown BOID yields an empty array. A zero
    ''' count still produces a valid array, because a declared upper bound of -1 means length 0.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Public Function GetCachedIDs(ByVal BOID As Int64) As Int64()
        Dim idList As SortedList

        If m_Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(BOID) Then
            Dim bogi As BusinessObjectGroupInfo = m_Portal.ConfigurationInfo.BusinessObjectGroupInfos(BOID)
            Dim all As New SortedList()
            For Each boi As BusinessObjectInfo In bogi.Members()
                Dim members As SortedList = CType(m_ByBOID(boi.ID), SortedList)
                If members IsNot Nothing Then
                    For Each de As DictionaryEntry In members
                        all(de.Key) = de.Value
                    Next
                End If
            Next
            Dim resultset((all.Count - 1)) As Int64
            all.Keys.CopyTo(resultset, 0)
            Return resultset
        Else
            idList = CType(m_ByBOID(BOID), SortedList)
            If idList Is Nothing Then Return New Int64() {}
            Dim res((idList.Count - 1)) As Int64
            idList.Keys.CopyTo(res, 0)
            Return res
        End If
    End Function
    ''' <summary>
    ''' The cached ids of the business object or group with the GUID (the callers name them by GUID).
    ''' </summary>
    Public Function GetCachedIDs(ByVal BOGUID As String) As Int64()
        If m_Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(BOGUID) Then
            Return GetCachedIDs(m_Portal.ConfigurationInfo.BusinessObjectGroupInfos(BOGUID).ID)
        End If
        Return GetCachedIDs(m_Portal.GetItemIDbyGUID(BOGUID))
    End Function
    ''' <summary>
    ''' Linear, case-insensitive search of the cached property names. Returns -1 when none matches,
    ''' and throws if the BOID has no BusinessObjectInfo.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Public Function GetCacheFieldIndex(ByVal BOID As Int64, ByVal FieldName As String) As Int32
        Dim bi As BusinessObjectInfo
        Dim fi() As BusinessObjectInfo.CachedPropertyInfo
        Dim i As Int32
        bi = Me.m_Portal.ConfigurationInfo.BusinessObjectInfos(BOID)
        fi = bi.m_CachedProperties
        For i = 0 To fi.GetUpperBound(0)
            If fi(i).Name.Equals(FieldName, StringComparison.InvariantCultureIgnoreCase) Then
                Return i
            End If
        Next i
        Return -1
    End Function
    ''' <summary>
    ''' Returns the first cached property whose name ends with the suffix, ignoring case. For
    ''' example, "_id" matches the first foreign-key-like field in declaration order.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Public Function GetCacheFieldIndexByEnding(ByVal BOID As Int64, ByVal FieldNameEnding As String) As Int32
        FieldNameEnding = FieldNameEnding.ToLower(System.Globalization.CultureInfo.InvariantCulture)
        Dim bi As BusinessObjectInfo
        Dim fi() As BusinessObjectInfo.CachedPropertyInfo
        Dim i As Int32
        bi = Me.m_Portal.ConfigurationInfo.BusinessObjectInfos(BOID)
        fi = bi.m_CachedProperties
        For i = 0 To fi.GetUpperBound(0)
            If fi(i).Name.EndsWith(FieldNameEnding, StringComparison.InvariantCultureIgnoreCase) Then
                Return i
            End If
        Next i
        Return -1
    End Function
    ''' <summary>
    ''' Only ID, BOID or GUID fields can lead to other objects. Any other name yields an empty
    ''' array. The result lists every "\"-separated path that AddFields reaches, in Hashtable order.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Public Function GetCacheFields(ByVal FieldName As String) As String()
        Dim h As New Collections.Hashtable
        If Not FieldName.EndsWith("_id", StringComparison.InvariantCultureIgnoreCase) AndAlso Not FieldName.EndsWith("_boid", StringComparison.InvariantCultureIgnoreCase) AndAlso Not FieldName.EndsWith("guid", StringComparison.InvariantCultureIgnoreCase) Then Return New String() {}
        AddFields("", FieldName, h, 0)
        Dim result((h.Count - 1)) As String
        Dim i As Integer
        For Each de As DictionaryEntry In h
            result(i) = CStr(de.Value)
            i += 1
        Next
        Return result
    End Function

    ''' <summary>
    ''' Recursively records reachable field paths in HT, with path levels joined by "\". The check
    ''' on Level stops after three levels (0 to 2), and the ContainsKey check stops repeats and
    ''' cycles.
    ''' </summary>
    Private Sub AddFields(ByVal Prefix As String, ByVal FieldName As String, ByVal HT As Collections.Hashtable, ByVal Level As Integer)
        Dim parts() As String
        Dim ix As Integer
        Dim ixx As Integer
        Dim Table As String
        Dim fieldTrunk As String
        If Level > 2 OrElse HT.ContainsKey(Prefix & FieldName) Then Exit Sub
        HT.Add(Prefix & FieldName, Prefix & FieldName)
        ' A "_BOID" field points at the business object table itself, so it is followed as
        ' "BusinessObject_ID". This suffix test is case-sensitive.
        If FieldName.EndsWith("_BOID") Then FieldName = "BusinessObject_ID"
        ' A GUID suffix without an underscore gets one, for example "test1_ItemGuid" becomes
        ' "test1_Item_GUID", so the split below sees GUID as its own part.
        If FieldName.EndsWith("guid", StringComparison.InvariantCultureIgnoreCase) AndAlso Not FieldName.EndsWith("_guid", StringComparison.InvariantCultureIgnoreCase) Then
            FieldName = FieldName.Substring(0, FieldName.Length - 4) & "_GUID"
        End If
        parts = Split(FieldName, "_")
        Dim fields() As Int64
        Dim bi As BusinessObjectInfo
        ' Joins all parts except the last. For "test1_country_id" the trunk is "test1_country",
        ' and the sibling path "test1_country_BOID" is recorded as well.
        For ix = 0 To parts.GetUpperBound(0) - 1
            If fieldTrunk <> "" Then fieldTrunk = fieldTrunk & "_"
            fieldTrunk = fieldTrunk & parts(ix)
        Next
        HT.Item(Prefix & fieldTrunk & "_BOID") = Prefix & fieldTrunk & "_BOID"
        If parts.GetUpperBound(0) >= 1 Then
            ' The second-to-last part names the target table prefix, for example "country_" for
            ' "test1_country_id". A name with no underscore leaves Table empty and ends the
            ' recursion.
            Table = m_Portal.ConfigurationInfo.GetTableFromPrefix(parts(parts.GetUpperBound(0) - 1) & "_")
        End If
        If Table <> "" Then
            fields = m_Portal.ConfigurationInfo.GetBOFromTable(Table)
            For ix = 0 To fields.GetUpperBound(0)
                bi = m_Portal.ConfigurationInfo.BusinessObjectInfos(fields(ix))
                ' For every business object stored in the target table, each cached ID or GUID
                ' property is followed one level deeper. Child paths are prefixed with the
                ' possibly rewritten FieldName.
                If bi.m_CachedProperties.Length > 0 Then
                    For ixx = 0 To bi.m_CachedProperties.GetUpperBound(0)
                        If bi.m_CachedProperties(ixx).Name.EndsWith("_id", StringComparison.InvariantCultureIgnoreCase) Then
                            AddFields(Prefix & FieldName & "\", bi.m_CachedProperties(ixx).Name, HT, Level + 1)
                        Else
                            If bi.m_CachedProperties(ixx).Name.EndsWith("guid", StringComparison.InvariantCultureIgnoreCase) Then
                                If Level < 5 Then
                                    AddFields(Prefix & FieldName & "\", bi.m_CachedProperties(ixx).Name, HT, Level + 1)
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds a lookup chain from a "\"-separated path such as "a_b_id\c_d_id\e_name". Each
    ''' adjacent pair of segments becomes one level, so that path yields two Hashtables. The last
    ''' segment sets the final BOID or GUID flag.
    ''' </summary>
    Public Function GetTranslationTree(ByVal Translation As String) As TranslationTree
        Dim s() As String
        s = Split(Translation, "\")
        GetTranslationTree = New TranslationTree(Me, s.Length - 1)

        Dim i As Int32
        For i = 0 To s.GetUpperBound(0) - 1
            Call AddToTree(i, s(i), s(i + 1), GetTranslationTree)
        Next i
        If s(s.GetUpperBound(0)).EndsWith("_boid", StringComparison.InvariantCultureIgnoreCase) Then
            GetTranslationTree.m_UseBOID(GetTranslationTree.m_UseBOID.GetUpperBound(0)) = True
        ElseIf s(s.GetUpperBound(0)).EndsWith("guid", StringComparison.InvariantCultureIgnoreCase) Then
            GetTranslationTree.m_UseGUID(GetTranslationTree.m_UseGUID.GetUpperBound(0)) = True
        End If

    End Function

    ''' <summary>
    ''' For each business object on FieldName's table, maps its BOID to the index of the cached
    ''' property named FindString in m_HTs(Level). A "_boid" target is looked up as "_ID", for
    ''' example "test1_BOID" becomes "test1_ID", and the next level is flagged to use the BOID.
    ''' </summary>
    Private Sub AddToTree(ByVal Level As Int32, ByVal FieldName As String, ByVal FindString As String, ByVal t As TranslationTree)
        If FindString.EndsWith("_boid", StringComparison.InvariantCultureIgnoreCase) Then
            t.m_UseBOID(Level + 1) = True
            FindString = FindString.Substring(0, FindString.Length - 4) & "ID"
        ElseIf FindString.EndsWith("guid", StringComparison.InvariantCultureIgnoreCase) Then
            t.m_UseGUID(Level + 1) = True
        End If

        Dim i, ii As Int32
        Dim bi() As BusinessObjectInfo
        bi = GetBOS(FieldName)
        For i = 0 To bi.GetUpperBound(0)
            For ii = 0 To bi(i).m_CachedProperties.GetUpperBound(0)
                If String.Equals(bi(i).m_CachedProperties(ii).Name, FindString, StringComparison.InvariantCultureIgnoreCase) Then
                    ' Hashtable.Add throws if the same BOID is added twice at one level. Exit For
                    ' keeps only the first matching property per business object.
                    t.m_HTs(Level).Add(bi(i).ID, ii)
                    Exit For
                End If
            Next ii
        Next i
    End Sub
    ''' <summary>
    ''' Returns every BusinessObjectInfo stored in the table named by the second-to-last underscore
    ''' part. Throws when no table is found, including for names with no underscore.
    ''' </summary>
    Private Function GetBOS(ByVal FieldName As String) As BusinessObjectInfo()
        Dim s() As String
        Dim fields() As Int64
        Dim Table As String
        Dim bis() As BusinessObjectInfo
        Dim i As Int32

        s = Split(FieldName, "_")
        If s.GetUpperBound(0) >= 1 Then
            Table = m_Portal.ConfigurationInfo.GetTableFromPrefix(s(s.GetUpperBound(0) - 1) & "_")
        End If
        If Table = "" Then Throw New Exception("Table = '' !")
        fields = m_Portal.ConfigurationInfo.GetBOFromTable(Table)
        ReDim bis(fields.GetUpperBound(0))
        For i = 0 To fields.GetUpperBound(0)
            bis(i) = m_Portal.ConfigurationInfo.BusinessObjectInfos(fields(i))
        Next
        Return bis
    End Function

    ''' <summary>
    ''' Holds one BOID-to-field-index Hashtable per step of a path. The flags have one entry more
    ''' than the tables: entry n tells whether the value reached after step n should be replaced by
    ''' that item's BOID, or resolved from a GUID.
    ''' </summary>
    Public Class TranslationTree
        Private m_Cache As Cache
        Friend m_HTs() As System.Collections.Hashtable = New System.Collections.Hashtable() {}
        Friend m_UseBOID() As Boolean = New Boolean() {}
        Friend m_UseGUID() As Boolean = New Boolean() {}
        Friend Sub New(ByVal Cache As Cache, ByVal Length As Integer)
            MyBase.New()
            Me.m_Cache = Cache
            ReDim m_HTs(Length - 1)
            ReDim m_UseBOID(Length)
            ReDim m_UseGUID(Length)
            For i As Integer = 0 To Me.m_HTs.GetUpperBound(0)
                Me.m_HTs(i) = New System.Collections.Hashtable
            Next
        End Sub
        ''' <summary>
        ''' The BOIDs that have a field index at the final step, in Hashtable order.
        ''' </summary>
        Public Function GetLastLevelBOIDs() As Int64()
            Dim res(Me.m_HTs(Me.m_HTs.GetUpperBound(0)).Count - 1) As Int64
            Dim de As DictionaryEntry
            Dim i As Integer
            For Each de In Me.m_HTs(Me.m_HTs.GetUpperBound(0))
                res(i) = CLng(de.Key)
                i += 1
            Next
            Return res
        End Function
        ''' <summary>
        ''' Follows the path from ID. At each step it looks up the current item, picks the field
        ''' index for its BOID, and reads that value as the next ID, resolving GUID text through
        ''' m_GUIDs. It returns 0 as soon as an item is uncached, a BOID has no index, or a value is
        ''' empty.
        ''' </summary>
        Public Function Translate(ByVal ID As Int64) As Int64
            Dim curVal As Int64
            Dim CI As Cache.CacheItem
            If Me.m_UseBOID(0) Then
                CI = CType(Me.m_Cache.m_IDs.Item(ID), Cache.CacheItem)
                curVal = CI.BOID
            Else
                curVal = ID
            End If
            ' Example with two steps: item 7's field at step 0 holds "12", so curVal becomes 12.
            ' Item 12's field at step 1 holds "30", so 30 is returned, or 30's BOID if the last
            ' flag is set.
            For curLevel As Integer = 1 To Me.m_UseBOID.GetUpperBound(0)
                If curVal = 0 Then Return 0
                CI = CType(Me.m_Cache.m_IDs.Item(curVal), Cache.CacheItem)
                If CI.Values Is Nothing Then Return 0
                If Not Me.m_HTs(curLevel - 1).ContainsKey(CI.BOID) Then Return 0
                Dim fieldIX As Integer = CInt(Me.m_HTs(curLevel - 1).Item(CI.BOID))
                If CI.Values(fieldIX) = "" Then
                    curVal = 0
                Else
                    If Me.m_UseGUID(curLevel) Then
                        curVal = CLng(Me.m_Cache.m_GUIDs.Item(CI.Values(fieldIX)))
                    Else
                        curVal = CLng(CI.Values(fieldIX))
                    End If
                End If
                If Me.m_UseBOID(curLevel) Then
                    CI = CType(Me.m_Cache.m_IDs.Item(curVal), Cache.CacheItem)
                    curVal = CI.BOID
                End If
            Next curLevel
            Return curVal
        End Function
    End Class

    ''' <summary>
    ''' Counts only in-memory entries, not items known solely from the file.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Public Function GetInMemoryCacheCount() As Integer
        Return Me.m_IDs.Count
    End Function
    <System.Diagnostics.DebuggerStepThrough()> Public Function IsCached(ByVal ID As Int64) As Boolean
        Return Me.m_IDs.ContainsKey(ID)
    End Function
    ''' <summary>
    ''' Only GUIDs registered by AddInternal are found here.
    ''' </summary>
    Public Function IsCached(ByVal Guid As String) As Boolean
        Return Me.m_GUIDs.ContainsKey(Guid)
    End Function
    <System.Diagnostics.DebuggerStepThrough()> Public Function CacheExists(ByVal ID As Int64) As Boolean
        Return Me.m_IDs.ContainsKey(ID)
    End Function
    ''' <summary>
    ''' Hashtable.Add throws on a duplicate ID. The exception is traced and swallowed before any
    ''' other index changes or the change event fires. Unlike AddInternal, no GUID is registered.
    ''' </summary>
    Friend Sub Add(ByVal Item As CacheItem)
        Try
            Me.m_IDs.Add(Item.ID, Item)
            ' Drops memoized foreign-language text so the next lookup rebuilds it from the new
            ' values.
            If Me.m_genericCache.ContainsKey(Item.ID) Then Me.m_genericCache.Remove(Item.ID)
            Dim lst As System.Collections.SortedList
            lst = CType(Me.m_ByBOID.Item(Item.BOID), System.Collections.SortedList)
            If lst Is Nothing Then
                lst = New System.Collections.SortedList
                Me.m_ByBOID.Item(Item.BOID) = lst
            End If
            If Not lst.ContainsKey(Item.ID) Then
                lst.Add(Item.ID, Nothing)
            End If
            ' False tells listeners that the item was added, not removed.
            Me.m_Portal.Application.RaiseCacheChanged(Item.ID, Item.BOID, False)
        Catch ex As Exception
            Me.m_Portal.m_Trace.BW2Trace(ex, Me)
        End Try
    End Sub
    ''' <summary>
    ''' Overwrites any existing entry and also indexes the item by its Item_Guid value. It runs
    ''' during LoadFile, and no CacheChanged event is raised.
    ''' </summary>
    Friend Sub AddInternal(ByVal Item As CacheItem)
        'Needed for Loading from disk so Events are not raised
        Try
            Me.m_IDs.Item(Item.ID) = Item

            Dim boi As BusinessObjectInfo = m_Portal.ConfigurationInfo.BusinessObjectInfos(Item.BOID)
            If boi IsNot Nothing Then
                ' m_IDs already holds its own copy of the structure, so this GUID reaches only the
                ' GUID index and not the stored entry.
                Item.GUID = boi.TranslateCache(Item, "[{Item_Guid}]", True)
                Me.m_GUIDs.Item(Item.GUID) = Item.ID
            End If
            If Me.m_genericCache.ContainsKey(Item.ID) Then Me.m_genericCache.Remove(Item.ID)
            Dim lst As System.Collections.SortedList
            lst = CType(Me.m_ByBOID.Item(Item.BOID), System.Collections.SortedList)
            If lst Is Nothing Then
                lst = New System.Collections.SortedList
                Me.m_ByBOID.Item(Item.BOID) = lst
            End If
            If Not lst.ContainsKey(Item.ID) Then
                lst.Add(Item.ID, Nothing)
            End If
        Catch ex As Exception
            Me.m_Portal.m_Trace.BW2Trace(ex, Me)
        End Try
    End Sub
    ''' <summary>
    ''' Evicts every item of one business object from all indexes without raising events. The BOID's
    ''' list is emptied but stays registered.
    ''' </summary>
    Friend Sub RemoveByBOID(ByVal BOID As Int64)
        Dim l As SortedList
        l = CType(Me.m_ByBOID(BOID), SortedList)
        If l Is Nothing Then Exit Sub
        Dim d As System.Collections.DictionaryEntry
        Dim dd As System.Collections.DictionaryEntry
        For Each d In l
            Dim ID As Int64 = CLng(d.Key)
            ' Removing from m_GUIDs inside its own For Each is followed at once by Exit For, so
            ' enumeration does not continue over the modified table.
            If m_GUIDs.ContainsValue(ID) Then
                For Each dd In m_GUIDs
                    If CLng(dd.Value) = ID Then
                        m_GUIDs.Remove(dd.Key)
                        Exit For
                    End If
                Next
            End If
            m_IDs.Remove(ID)
            m_genericCache.Remove(ID)
        Next
        l.Clear()
    End Sub
    ''' <summary>
    ''' Drops the memo entry first. Then, if the item is cached, removes it from the per-BOID list,
    ''' the GUID index and the main table. An unknown ID only loses its memo entry and raises no
    ''' event.
    ''' </summary>
    Friend Sub Remove(ByVal ID As Int64)
        Dim ci As CacheItem
        Dim de As DictionaryEntry
        If Me.m_genericCache.ContainsKey(ID) Then Me.m_genericCache.Remove(ID)
        If Me.m_IDs.ContainsKey(ID) Then
            ci = CType(Me.m_IDs.Item(ID), CacheItem)
            Dim l As SortedList
            l = CType(m_ByBOID.Item(ci.BOID), SortedList)
            If l IsNot Nothing Then
                l.Remove(ID)
            End If
            For Each de In m_GUIDs
                If CLng(de.Value) = ID Then
                    m_GUIDs.Remove(de.Key)
                    Exit For
                End If
            Next
            m_IDs.Remove(ID)
            ' The removal event is raised only for items whose business object is still
            ' configured.
            If ci.BOID <> 0 AndAlso m_Portal.ConfigurationInfo.BusinessObjectInfos.Exists(ci.BOID) Then
                m_Portal.Application.RaiseCacheChanged(ID, ci.BOID, True)
            End If
        End If
    End Sub
    ReadOnly Property Count() As Integer
        <System.Diagnostics.DebuggerStepThrough()> Get
            Return Me.m_IDs.Count
        End Get
    End Property
    ''' <summary>
    ''' Writes the whole in-memory cache to Filename, replacing any existing file. LoadFile reads
    ''' the same layout back, so any change here must be mirrored there.
    ''' </summary>
    Friend Sub SaveFile()
        Dim t1, t2 As Long
        Dim stream As System.IO.FileStream
        Dim binwriter As System.IO.BinaryWriter
        Dim data As Byte()
        Dim dataw As System.IO.BinaryWriter
        Dim datas As System.IO.MemoryStream
        ' Pending translation and image data are saved together with the cache.
        Me.m_Portal.Translation.SaveIfInvalid()
        Me.m_Portal.Images.SaveIfInvalid()
        t1 = Date.Now.Ticks
        stream = New System.IO.FileStream(Me.Filename, System.IO.FileMode.Create)
        Try
        binwriter = New System.IO.BinaryWriter(stream)
        ' Header: MaxVersion, then two zero Int64 values, then the Int32 version. LoadFile reads a
        ' zero second value as the sign of this encrypted layout.
        binwriter.Write(Me.m_MaxVersion)
        binwriter.Write(CLng(0))
        binwriter.Write(CLng(0))
        binwriter.Write(CacheVersion)

        ' The payload is built in memory with a 3 MB starting capacity, because it is encrypted as
        ' one block. The stream grows as needed.
        datas = New System.IO.MemoryStream(1024 * 1024 * 3)
        dataw = New System.IO.BinaryWriter(datas)
        dataw.Write(CLng(Me.m_IDs.Count))
        Dim de As DictionaryEntry
        Dim ci As CacheItem
        Dim ix As Integer
        For Each de In Me.m_IDs
            ci = CType(de.Value, CacheItem)
            dataw.Write(ci.ID)
            dataw.Write(ci.BOID)
            ' Stores the upper bound, not the count, so LoadFile can ReDim directly. Nothing
            ' values are written as "", so they reload as empty strings.
            dataw.Write(ci.Values.GetUpperBound(0))
            For ix = 0 To ci.Values.GetUpperBound(0)
                If ci.Values(ix) Is Nothing Then
                    dataw.Write("")
                Else
                    dataw.Write(ci.Values(ix))
                End If
            Next
        Next
        dataw.Write(CLng(0))
        data = datas.ToArray()
        ' The branch is chosen by CacheVersion. With the current value, 17, the FastEncrypt XOR
        ' mask is applied.
        If CacheVersion = 3 Then
            Dim cpt As New BW2Global.Security.CryptoProvider
            data = cpt.Encrypt(data, Cache.cryptokey, BW2Global.Security.EncryptionMethod.Aes, BW2Global.Security.CompressionMethod.None, BW2Global.Security.MessageAuthenticationMethod.HmacSha256)
        ElseIf CacheVersion = 4 OrElse CacheVersion >= 7 Then
            data = FastEncrypt(data)
        End If
        ' Length-prefixed payload, followed by the recover-date ticks that LoadFile compares with
        ' the portal's last recover date.
        binwriter.Write(data.Length)
        binwriter.Write(data)
        binwriter.Write(Me.m_Portal.m_LastRecoverDate.Ticks)

        datas.Close()
        binwriter.Close()
        dataw.Close()
        Finally
        stream.Close()
        End Try
        t2 = Date.Now.Ticks
        ' Set only after a complete write. An exception skips it.
        Me.m_LastSaveTime = Date.Now
    End Sub
    Friend ReadOnly Property LastSaveTime() As Date
        Get
            Return Me.m_LastSaveTime
        End Get
    End Property
    Friend Property MaxVersion() As Int64
        Get
            Return Me.m_MaxVersion
        End Get
        Set(ByVal Value As Int64)
            Me.m_MaxVersion = Value
        End Set
    End Property
    ''' <summary>
    ''' Reads only the first Int64, which SaveFile writes from MaxVersion. A missing or unreadable
    ''' file gives -1.
    ''' </summary>
    Friend Function GetFileMaxVersion(ByVal Filename As String) As Int64
        Dim version As Int64
        Dim stream As System.IO.FileStream
        Dim binreader As System.IO.BinaryReader
        If Not System.IO.File.Exists(Filename) Then
            Return -1
        End If
        Try : stream = New System.IO.FileStream(Filename, System.IO.FileMode.Open, System.IO.FileAccess.Read)
            binreader = New System.IO.BinaryReader(stream)
            version = binreader.ReadInt64()
            binreader.Close()
            stream.Close()
        Catch
            If stream IsNot Nothing Then stream.Close()
            Return -1
        End Try
        Return version
    End Function
    ''' <summary>
    ''' Joins the user's language numbers as two-digit codes, for example languages 1 and 3 give
    ''' "0103.cache" under UserPath\Cache\. Each language set therefore has its own file.
    ''' </summary>
    Friend ReadOnly Property Filename() As String
        Get
            Dim s As String
            For i As Int32 = 0 To Me.m_Portal.User.LanguagesCount - 1
                s = s & Format(Me.m_Portal.User.Languages(i), "00")
            Next
            Return Me.m_Portal.UserPath & "Cache\" & s & ".cache"
        End Get
    End Property
    ''' <summary>
    ''' Restores the cache from Filename. Any exception, including an expired version or a recovery
    ''' mismatch, resets MaxVersion to -1, traces the error, deletes the file and returns.
    ''' MaxVersion takes the file's first value only after a full read.
    ''' </summary>
    Friend Sub LoadFile()
        Dim itemCount As Int64
        Dim rowCount As Int64
        Dim ix As Int32
        Dim collItm As CacheItem
        Dim stream As System.IO.FileStream
        Dim binreader As System.IO.BinaryReader
        Dim encryptedStream As System.IO.MemoryStream
        Dim region As Int64
        Dim encryptedRegion As Int64
        If Not System.IO.File.Exists(Me.Filename) Then Exit Sub
        itemCount = -1
        stream = Nothing
        binreader = Nothing
        Try
            Try
                stream = New System.IO.FileStream(Me.Filename, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
                binreader = New System.IO.BinaryReader(stream)

                ' The first Int64 is the MaxVersion written by SaveFile, despite the local
                ' variable's name.
                itemCount = binreader.ReadInt64()
                region = binreader.ReadInt64() 'BOID in V2 CDBVERSION/Encrypt in V3/4
                ' A zero second value marks the encrypted layout. A nonzero value is taken as the
                ' item count, and items are read unencrypted straight from the file.
                If region = 0 Then
                    encryptedRegion = binreader.ReadInt64() ' Encrypt in V3

                    If region = 0 Then
                        'since V3
                        Try
                            Dim fileCacheVersion = binreader.ReadInt32()
                            ' Older files throw here. The outer Catch then deletes the file, so a
                            ' version bump forces a rebuild.
                            If fileCacheVersion < RequiredCacheVersion Then
                                binreader.Close()
                                Throw New BW2Global.BW2Exception("Cache expired")
                            End If
                            Dim encryptedDataLen = binreader.ReadInt32()
                            Dim encryptedData(encryptedDataLen) As Byte
                            binreader.Read(encryptedData, 0, encryptedDataLen)
                            Me.RestoreDate = New System.DateTime(binreader.ReadInt64())
                            binreader.Close()
                            ' A cache saved before the portal's last recovery is rejected, because
                            ' its contents may predate the recovered data.
                            If Me.RestoreDate <> Me.m_Portal.m_LastRecoverDate Then
                                Throw New BW2Global.BW2Exception("Cache invalid due to recovery of " & Format(Me.m_Portal.m_LastRecoverDate, "dd.MM.yyyy HH:mm"))
                            End If
                            ' XOR is its own inverse, so this restores the bytes written by
                            ' FastEncrypt. The reader then switches to the decrypted payload,
                            ' whose first Int64 is the item count.
                            encryptedData = FastDecrypt(encryptedData)
                            encryptedStream = New System.IO.MemoryStream(encryptedData, False)
                            binreader = New System.IO.BinaryReader(encryptedStream)
                            region = binreader.ReadInt64()
                        Catch ex As System.IO.EndOfStreamException
                        End Try

                    End If
                End If

                For rowCount = 1 To region

                    collItm = New CacheItem
                    collItm.ID = binreader.ReadInt64()
                    collItm.BOID = binreader.ReadInt64()
                    ' The stored Int32 is the upper bound, so ReDim gives exactly the saved number
                    ' of values.
                    ReDim collItm.Values(binreader.ReadInt32)

                    For ix = 0 To collItm.Values.GetUpperBound(0)
                        collItm.Values(ix) = binreader.ReadString()

                    Next ix
                    ' Items whose business object is no longer configured are skipped.
                    If Me.m_Portal.ConfigurationInfo.BusinessObjectInfos.Exists(collItm.BOID) Then
                        Me.AddInternal(collItm)
                    End If

                Next rowCount
                ' In the current layout encryptedRegion is 0, so the trailing zero Int64 that
                ' SaveFile writes after the items is read here.
                If encryptedRegion > 0 Then
                    region = encryptedRegion
                Else
                    region = binreader.ReadInt64
                End If
                If Not encryptedStream Is Nothing Then encryptedStream.Close()
            Finally
                If Not binreader Is Nothing Then
                    Try
                        binreader.Close()
                    Catch ex As Exception
                    End Try
                End If
                If Not stream Is Nothing Then
                    Try
                        stream.Close()
                    Catch ex As Exception
                    End Try
                End If
            End Try
        Catch ex As Exception
            Me.m_MaxVersion = -1
            Me.m_Portal.m_Trace.BW2Trace(ex, Me)
            Try
                If System.IO.File.Exists(Me.Filename) Then
                    System.IO.File.Delete(Me.Filename)
                End If
            Catch
            End Try
            Exit Sub
        End Try
        Me.m_MaxVersion = itemCount
    End Sub

    ''' <summary>
    ''' XORs each byte with 20 + (key byte + index) mod 235, so every mask lies between 20 and 254.
    ''' For example, key byte 100 at index 200 gives (300 mod 235) + 20 = 85. The array is changed
    ''' in place and returned. The Static locals are computed once and then reused.
    ''' </summary>
    Friend Shared Function FastEncrypt(ByVal b() As Byte) As Byte()
        Static lenCrypt As Int32 = cryptokey.Length
        Static cryptoarray() As Byte = Nothing
        Static cryptoints(cryptokey.Length - 1) As Int32
        If cryptoarray Is Nothing Then
            cryptoarray = System.Text.Encoding.ASCII.GetBytes(cryptokey)
            For ix As Integer = 0 To cryptoarray.GetUpperBound(0)
                cryptoints(ix) = CInt(cryptoarray(ix))
            Next
        End If
        For ix As Integer = 0 To b.GetUpperBound(0)
            b(ix) = CByte(b(ix) Xor (20 + (cryptoints(ix Mod lenCrypt) + ix) Mod 235))
        Next
        Return b
    End Function

    ''' <summary>
    ''' Applying the same XOR mask twice restores the input, so decryption is encryption.
    ''' </summary>
    Friend Shared Function FastDecrypt(ByVal b() As Byte) As Byte()
        Return FastEncrypt(b)
    End Function

    ''' <summary>
    ''' Keeps the cache in step with deletions made anywhere in the application.
    ''' </summary>
    Private Sub app_ItemDelete(ByVal ItemID As Int64, ByVal boi As BusinessObjectInfo) Handles m_app.ItemDelete
        Me.Remove(ItemID)
    End Sub


    ''' <summary>
    ''' A cached item is formatted from the cache without caption translation. Otherwise the item
    ''' itself fills the format through ReplaceSQL. ID 0 gives "".
    ''' </summary>
    Public Function GetItemTextFormatted(ByVal item As BusinessItem, ByVal format As String) As String
        If item.ID = 0 Then Return ""
        If Me.IsCached(item.ID) Then
            Return GetItemTextFormatted(item.ID, format)
        Else
            Return item.ReplaceSQL(format, False, Nothing, False)
        End If
    End Function

    ''' <summary>
    ''' "dump", matched case-insensitively, lists every column as name='value'. Any other format has
    ''' each "[{column}]" placeholder replaced with row ix's SQL value, ignoring case. Placeholders
    ''' without a matching column stay as they are.
    ''' </summary>
    Public Function GetItemTextFormatted(ByVal t As Tools.Table, ByVal ix As Integer, ByVal format As String) As String
        If String.Equals(format, "dump", StringComparison.InvariantCultureIgnoreCase) Then
            Dim res As New StringBuilder
            For i As Integer = 0 To t.Columns.Count - 1
                Dim colname As String = t.Columns.Column(i).Name
                res.Append(colname).Append("='").Append(t.GetValueSQL(ix, i, False)).Append("' ")
            Next
            Return res.ToString()
        Else
            For i As Integer = 0 To t.Columns.Count - 1
                format = Replace(format, "[{" & t.Columns.Column(i).Name & "}]", t.GetValueSQL(ix, i, False), , , CompareMethod.Text)
            Next
            Return format
        End If
    End Function

    ''' <summary>
    ''' These BusinessItem overloads use the business object's default short, medium or long format.
    ''' </summary>
    Public Function GetItemTextShort(ByVal item As BusinessItem) As String
        Return GetItemTextFormatted(item, item.BusinessObject.CacheDefaultFormatShort)
    End Function

    Public Function GetItemTextMedium(ByVal item As BusinessItem) As String
        Return GetItemTextFormatted(item, item.BusinessObject.CacheDefaultFormatMedium)
    End Function

    Public Function GetItemTextLong(ByVal item As BusinessItem) As String
        Return GetItemTextFormatted(item, item.BusinessObject.CacheDefaultFormatLong)
    End Function

    ' Find itemid based on cachestring vs business object field name/id/format and use that itemid to return it's friendly cache string.
    ' Pass the cachename as BOGUID (if cache gets it's itemid from multiple bo's) or the cache bogui to lookup.
    ' Pass the complete value for your text field so it can find the itemid for that.
    ' The first matching item it returns is because there usually only is 1 result anyway.
    ' eg : lookup itemText(7....,"....[{test1_name_nl}]","medium","long")
    Default Public ReadOnly Property LookupItemText(ByVal BOGUID As String, ByVal FindText As String, ByVal FindFormat As String, ByVal LookupFormat As String, ByVal DefaultText As String) As String
        Get
            ' Linear scan in ascending ID order. An exception on one item only skips that item.
            Dim i As Integer
            Dim a() As Int64
            a = m_Portal.Cache.GetCachedIDs(BOGUID)
            For i = 0 To a.GetUpperBound(0)
                Try
                    If m_Portal.Cache.GetItemText(a(i), FindFormat) = FindText Then
                        Return m_Portal.Cache.GetItemText(a(i), LookupFormat)

                    End If
                Catch
                End Try
            Next i
            Return DefaultText
        End Get
    End Property

    ' Find the first id where the cache text matches the text and format from the cache. Pass the cachename as BOGUID (if cache gets it's itemid from multiple bo's) or the cache bogui to lookup.
    ' Pass the complete value for your text field so it can finter [item.id with that text]
    Public ReadOnly Property LookupItemID(ByVal BOGUID As String, ByVal FindText As String, ByVal FindFormat As String, Optional ByVal CaseSensitive As Boolean = True) As Int64
        Get
            ' If() turns a Nothing text into "", so an empty FindText matches items whose text
            ' resolves to Nothing. Returns 0 when nothing matches.
            Dim i As Integer
            Dim a() As Int64
            a = m_Portal.Cache.GetCachedIDs(BOGUID)
            For i = 0 To a.GetUpperBound(0)
                Try
                    Dim cachetextmatch As String
                    cachetextmatch = If(m_Portal.Cache.GetItemText(a(i), FindFormat), "")
                    If CaseSensitive Then
                        If cachetextmatch = FindText Then Return a(i)
                    Else
                        If String.Equals(cachetextmatch, FindText, StringComparison.InvariantCultureIgnoreCase) Then Return a(i)
                    End If
                Catch
                End Try
            Next i
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Return any case insensitive value lookups as CacheLookupMatch (itemid, format, isexact)
    ''' </summary>
    ''' <param name="ObjectGUID">Any table or table group.</param>
    ''' <param name="InValue">Value to lookup.</param>
    ''' <param name="Format">Return any value where short or format equals InValue.</param>
    ''' <param name="ValidationRuleSQL">The SQL used when specifying a complex match. E.g. "active=1 AND (action='media' or mediAction = 'munition')"</param>
    ''' <param name="MatchExact">When false also returns results where the format result merely partially matches the result.<</param>
    ''' <returns>[{ItemId, Format, IsExact}]</returns>
    ''' <remarks></remarks>
    Public Function LookupItemIDs(ObjectGUID As String, InValue As String, Format As String, ValidationRuleSQL As String, MatchExact As Boolean) As IEnumerable(Of CacheLookupMatch)
        ' A group GUID takes precedence. Any other GUID is resolved as a single business object.
        If m_Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(ObjectGUID) Then
            Return m_Portal.Cache.LookupItemIDs(m_Portal.ConfigurationInfo.BusinessObjectGroupInfos(ObjectGUID), InValue, Format, ValidationRuleSQL, MatchExact)
        End If
        Return m_Portal.Cache.LookupItemIDs(m_Portal.ConfigurationInfo.BusinessObjectInfos(ObjectGUID), InValue, Format, ValidationRuleSQL, MatchExact)
    End Function

    ''' <summary>
    ''' Return any case insensitive value lookups as CacheLookupMatch (itemid, format, isexact)
    ''' </summary>
    ''' <param name="bogi">A table group.</param>
    ''' <param name="InValue">Value to lookup.</param>
    ''' <param name="Format">Return any value where short or format equals InValue.</param>
    ''' <param name="ValidationRuleSQL">The SQL used when specifying a complex match. E.g. "active=1 AND (action='media' or mediAction = 'munition')"</param>
    ''' <param name="MatchExact">When false also returns results where the format result merely partially matches the result.<</param>
    ''' <returns>[{ItemId, Format, IsExact}]</returns>
    ''' <remarks></remarks>
    Public Function LookupItemIDs(bogi As BusinessObjectGroupInfo, InValue As String, Format As String, ValidationRuleSQL As String, MatchExact As Boolean) As IEnumerable(Of CacheLookupMatch)
        ' MembersID is a comma-separated list of BOIDs. Each member is searched in turn and the
        ' results are concatenated, so one item can appear once per member that caches it.
        Dim tlist As New List(Of CacheLookupMatch)
        Dim member_ids As String = bogi.MembersID
        If String.IsNullOrEmpty(member_ids) Then Return tlist
        For Each member_id As String In Split(member_ids, ",")
            Dim boi As BusinessObjectInfo = m_Portal.ConfigurationInfo.BusinessObjectInfos(CLng(member_id))
            tlist.AddRange(LookupItemIDs(boi, InValue, Format, ValidationRuleSQL, MatchExact))
        Next
        Return tlist
    End Function

    ''' <summary>
    ''' Return any case insensitive value lookups as CacheLookupMatch (itemid, format, isexact)
    ''' </summary>
    ''' <param name="boi">Any table.</param>
    ''' <param name="InValue">Value to lookup.</param>
    ''' <param name="Format">Return any value where short or format equals InValue.</param>
    ''' <param name="ValidationRuleSQL">The SQL used when specifying a complex match. E.g. "active=1 AND (action='media' or mediAction = 'munition')"</param>
    ''' <param name="MatchExact">When false also returns results where the format result merely partially matches the result.<</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LookupItemIDs(boi As BusinessObjectInfo, InValue As String, Format As String, ValidationRuleSQL As String, MatchExact As Boolean) As IEnumerable(Of CacheLookupMatch)
        ' Every item is compared with InValue through the short default format and, if the format
        ' holds more, through the remaining template. Only the first test that succeeds adds an
        ' item, so each item appears at most once.
        Dim tlist As New List(Of CacheLookupMatch)

        If String.IsNullOrEmpty(Format) Then Return tlist
        InValue = InValue.ToLower(System.Globalization.CultureInfo.InvariantCulture)
        Format = boi.GetCacheFormat(Format)
        ' Removes the short default from the resolved template. If nothing remains, for example
        ' when Format was the short preset, only the short text is compared.
        Format = Trim(Replace(Format, boi.CacheDefaultFormatShort, "", , , CompareMethod.Text))
        Dim ReadFullCache As Boolean = Format <> ""

        'Check if active fields can be tested (no access to itemtext because item.guid = InValue...)
        Dim ActiveProperty As String = ""
        Dim ActiveField As String = ""
        ' If several cached properties end in "_active", the last one wins. Its template is used
        ' to skip inactive items below.
        Dim requestedCacheFields() As String = Split(boi.CachedProperties, ";")
        For nr As Integer = 0 To requestedCacheFields.GetUpperBound(0)
            If requestedCacheFields(nr).EndsWith("_active", StringComparison.InvariantCultureIgnoreCase) Then
                ActiveProperty = "[{" & requestedCacheFields(nr) & "}]"
                ActiveField = requestedCacheFields(nr)
            End If
        Next
        'Check if active fiekld with validationrule.
        'this does not apply to any other field in the config, use "wsf" select.
        If ValidationRuleSQL <> "" Then
            ' A validation rule is accepted only if it reduces to "1" once the active field name,
            ' outer brackets, "=" and spaces are removed. For example "(test1_active = 1)" passes.
            ' Any other rule returns an empty list.
            If Replace(ValidationRuleSQL, ActiveField, "", , , CompareMethod.Text).TrimStart("(".ToCharArray()).TrimEnd(")".ToCharArray()).Replace("=", "").Replace(" ", "") <> "1" Then
                Return tlist
            End If
        End If

        For Each item_id As Long In GetCachedIDs(boi.ID)
            Dim is_active As Boolean = False
            ' If the active flag cannot be read, is_active stays False and the item is skipped.
            If ActiveProperty <> "" Then TryGetItemBoolean(item_id, ActiveProperty, is_active)
            If ActiveProperty = "" OrElse is_active Then
                If String.Compare(InValue, Me.GetItemTextShort(item_id), True) = 0 Then
                    tlist.Add(New CacheLookupMatch(item_id, "Short", True))
                ElseIf ReadFullCache Then
                    If String.Compare(InValue, Me.GetItemText(item_id, Format), True) = 0 Then
                        tlist.Add(New CacheLookupMatch(item_id, Format, True))
                    ElseIf Not MatchExact AndAlso Me.GetItemText(item_id, Format).IndexOf(InValue, StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                        tlist.Add(New CacheLookupMatch(item_id, Format, False))
                    End If
                End If
            End If
        Next

        Return tlist
    End Function
End Class
