' Keeps translation records in memory and resolves lookup keys to captions, grouping records by
' business solution so a key can resolve differently per solution. Records live in one growable
' array indexed by translation ID; each SolutionTranslationCache maps lowercase field names,
' either exact or as suffix patterns, to positions in that array. Add and Remove keep the array,
' the ID table and the per-solution tables consistent and raise the portal's translation-changed
' notification. Lookups search the requested solution first, then the other solutions, then the
' system solution. Save and Load persist everything to a per-user binary file whose header tells
' the current format apart from expired ones.
Imports System.IO
Imports System.Globalization
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Global

Public Class TranslationCache
    Implements IDisposable
    ''' <summary>
    ''' Upper limit for caption numbers accepted by CaptionNumbers.
    ''' </summary>
    Private m_CaptionCount As Integer = 10
    ''' <summary>
    ''' This solution is always searched last by the private GetFieldTranslationIndex, so its
    ''' entries act as defaults.
    ''' </summary>
    Public Const SystemSolutionGUID As String = "d09c0f31-f7ca-4d8a-8dbc-a4df3b137ea7"
    Public Const PortalSolutionGUID As String = "<portal-solution-guid>"
    ''' <summary>
    ''' Parsed result of CaptionNumbers, kept together with the raw registry text it came from so
    ''' parsing is only repeated when that text changes.
    ''' </summary>
    Private m_CaptionNo() As Integer = {}
    Private m_CaptionNoStr As String = ""
    ''' <summary>
    ''' Separators may be CRLF, comma or semicolon, and spaces are removed. For example, "3, 5;12"
    ''' followed by a line break and "7" becomes 3;5;12;7. Values 3, 5 and 7 are kept and 12 is
    ''' dropped because it is above m_CaptionCount, giving {3,5,7}. At most 10 numbers are returned.
    ''' </summary>
    Public ReadOnly Property CaptionNumbers() As Integer()
        Get
            Dim sCaptionNumbers As String = m_Portal.RegistryEntry("021a7ccc-3dd6-452a-b9b6-85503fc8c814")
            If sCaptionNumbers Is Nothing Then sCaptionNumbers = ""
            If m_CaptionNo.Length = 0 OrElse Not m_CaptionNoStr = sCaptionNumbers Then
                Dim s() As String = Split(sCaptionNumbers.Replace(vbCrLf, ";").Replace(",", ";").Replace(" ", ""), ";")
                ' Sized for every token; n counts accepted values. A rejected value is overwritten
                ' by the next token.
                Dim iIndex As Integer() = New Integer(s.GetUpperBound(0)) {}
                Dim n As Integer = 0
                For i As Integer = 0 To s.GetUpperBound(0)
                    If s(i) = "" = False Then
                        If IsNumeric(s(i)) Then
                            Try
                                iIndex(n) = CInt(s(i))
                                If iIndex(n) <= m_CaptionCount Then
                                    n += 1
                                End If
                            Catch
                            End Try
                        End If
                    End If
                Next
                ' No usable number, which includes an empty registry entry, where Split yields one
                ' empty token: fall back to caption 1. The array always has at least one slot for
                ' this.
                If n = 0 Then
                    iIndex(0) = 1
                    n = 1
                End If
                n = Math.Min(10, n)

                ReDim Preserve iIndex(n - 1)
                m_CaptionNo = iIndex
                m_CaptionNoStr = sCaptionNumbers
            End If
            Return m_CaptionNo
        End Get
    End Property
    ''' <summary>
    ''' One translation record. Load builds records from the stream, so m_Captions stays Nothing and
    ''' Caption returns m_TempCurrentCaption for any index.
    ''' </summary>
    Public Structure TranslationCacheItem
        Friend m_IsRTF As Boolean
        Friend m_ID As Long
        Friend m_Field As String
        Friend m_Captions() As String
        Friend m_Hidden As Boolean
        Friend m_Type As String
        Friend m_TempCurrentCaption As String
        Friend m_SolutionGuid As String

        Public ReadOnly Property ID() As Long
            Get
                Return m_ID
            End Get
        End Property

        Public ReadOnly Property Field() As String
            Get
                Return m_Field
            End Get
        End Property
        Public ReadOnly Property Type() As String
            Get
                Return m_Type
            End Get
        End Property

        Public ReadOnly Property Hidden() As Boolean
            Get
                Return m_Hidden
            End Get
        End Property

        ''' <summary>
        ''' When m_Captions is set, an index outside its bounds throws. Otherwise the index is
        ''' ignored.
        ''' </summary>
        Default Public ReadOnly Property Caption(ByVal Index As Integer) As String
            Get
                If m_Captions Is Nothing Then
                    Return m_TempCurrentCaption
                Else
                    If Index < 0 OrElse Index > m_Captions.GetUpperBound(0) Then Throw New Exception("index out of range")
                    Return m_Captions(Index)
                End If
            End Get
        End Property

        Public ReadOnly Property TextFormat() As OblaTec.BW2Browser.Controls.TextFormatType
            Get
                If Me.m_IsRTF Then
                    Return Controls.TextFormatType.Rtf
                Else
                    Return Controls.TextFormatType.Text
                End If
            End Get
        End Property
        ''' <summary>
        ''' Record layout: IsRTF byte, Int64 ID, field, type, Hidden byte, current caption.
        ''' ReadFromStream must read the fields in exactly this order.
        ''' </summary>
        Friend Sub WriteToStream(ByVal bw As BinaryWriter, ByVal CapCount As Integer)
            bw.Write(CType(Me.m_IsRTF, Byte))
            bw.Write(Me.m_ID)
            ' A Nothing field compares equal to "" in VB, so the Else branch writes "" in its
            ' place. This is needed because BinaryWriter cannot write a null string.
            If Not Me.m_Field = "" Then
                bw.Write(Me.m_Field)
            Else
                bw.Write("")
            End If
            If Not Me.m_Type = "" Then
                bw.Write(Me.m_Type)
            Else
                bw.Write("")
            End If
            bw.Write(CType(Me.m_Hidden, Byte))
            If Me.m_TempCurrentCaption Is Nothing Then
                bw.Write("")
            Else
                bw.Write(m_TempCurrentCaption)
            End If
        End Sub
        Friend Sub ReadFromStream(ByVal br As BinaryReader, ByVal CapCount As Integer)
            Me.m_IsRTF = CType(br.ReadByte, Boolean)
            Me.m_ID = br.ReadInt64
            Me.m_Field = br.ReadString
            Me.m_Type = br.ReadString
            Me.m_Hidden = CType(br.ReadByte, Boolean)
            Me.m_TempCurrentCaption = br.ReadString
        End Sub
    End Structure

    ''' <summary>
    ''' Per-solution index into the owner's item array. m_HTKey maps exact lowercase field names to
    ''' positions. m_HTLike maps suffix patterns, taken from fields that start with "*" and stored
    ''' without the star, to positions.
    ''' </summary>
    Public Class SolutionTranslationCache
        Implements IDisposable
        Private m_SolutionGUID As String = ""
        Friend m_HTKey, m_HTLike As New Hashtable
        Private m_TranslationCache As TranslationCache
        Private m_LIKE As SortedDictionary(Of String, Integer)
        Friend Sub New(ByVal TranslationCache As TranslationCache)
            MyBase.New()
            Me.m_TranslationCache = TranslationCache
        End Sub


        ''' <summary>
        ''' Clears both tables and drops the back reference. The shared item array itself belongs to
        ''' the owning TranslationCache.
        ''' </summary>
        Friend Sub Dispose() Implements IDisposable.Dispose
            m_HTKey.Clear()
            m_HTLike.Clear()
            m_HTKey = Nothing
            m_HTLike = Nothing
            m_TranslationCache = Nothing
        End Sub

        ''' <summary>
        ''' A leading "*" selects the suffix table, with the star stripped; any other key is looked
        ''' up in the exact table. Returns -1 on a miss.
        ''' </summary>
        Friend Function GetKeyIndex(ByVal Key As String) As Integer
            If Key.StartsWith("*") Then
                Key = Key.Substring(1)
                If m_HTLike.ContainsKey(Key) Then
                    Return CInt(m_HTLike.Item(Key))
                End If
            Else
                If m_HTKey.ContainsKey(Key) Then
                    Return CInt(m_HTKey.Item(Key))
                End If
            End If
            Return -1
        End Function


        ''' <summary>
        ''' An exact match wins and sets MatchedExact. Otherwise the longest suffix pattern the key
        ''' ends with is chosen. For example, "supplier_text" with patterns "text" and "_text"
        ''' resolves to "_text". Keys containing a space never get a suffix match.
        ''' </summary>
        Friend Function GetFieldTranslationIndex(ByVal Key As String, Optional ByRef MatchedExact As Boolean = True) As Integer
            'Key=VIP_PATH_LABEL
            If m_HTKey.ContainsKey(Key) Then
                MatchedExact = True
                Return CInt(m_HTKey.Item(Key))
            Else
                MatchedExact = False
                If Key.IndexOf(" ") >= 0 Then Return -1
                Dim sLike As String = "", sFoundBestLike As String = "", iFoundBestLike As Integer = -1, de As DictionaryEntry
                Dim enumhs As Collections.IDictionaryEnumerator = Me.m_HTLike.GetEnumerator
                While enumhs.MoveNext
                    de = DirectCast(enumhs.Current, DictionaryEntry)
                    sLike = CStr(de.Key)
                    If Key.EndsWith(sLike) Then
                        If sLike.Length > sFoundBestLike.Length Then
                            sFoundBestLike = sLike
                            iFoundBestLike = CInt(de.Value)
                        End If
                    End If
                End While
                Return iFoundBestLike
            End If
        End Function

    End Class

    Private m_Portal As OblaTec.BW2Browser.Portal
    ''' <summary>
    ''' -1 means nothing was loaded from a cache file. Save writes the value and Load reads it back.
    ''' </summary>
    Friend m_MaxVersion As Long = -1
    Private WithEvents m_app As Application
    ''' <summary>
    ''' Growth step for m_Items. The initial array has m_OverHead+1 slots.
    ''' </summary>
    Private m_OverHead As Integer = 100
    Private m_Items(m_OverHead) As TranslationCacheItem
    Private m_Count As Integer
    ''' <summary>
    ''' Maps a translation ID to its position in m_Items.
    ''' </summary>
    Private m_IDs As New Hashtable
    ''' <summary>
    ''' Maps a business solution GUID to its SolutionTranslationCache.
    ''' </summary>
    Private m_Solutions As New Hashtable
    ''' <summary>
    ''' Set by Remove so that SaveIfInvalid rewrites the cache file. Reset by Save.
    ''' </summary>
    Friend m_invalidated As Boolean = False
    Private RequiredCacheVersion As Integer = 1
    Private CacheVersion As Integer = 1
    ''' <summary>
    ''' IDs already flagged by MarkTranslationAsUsed. Clear does not empty this table, so each ID is
    ''' updated at most once per instance.
    ''' </summary>
    Private m_htMarkedTranslations As New Hashtable

    Friend Sub New(ByVal Portal As OblaTec.BW2Browser.Portal)
        MyBase.New()
        Me.m_Portal = Portal
        Me.m_app = Portal.Application
        Clear()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Clear()
        Me.m_Items = Nothing
        Me.m_IDs = Nothing
        Me.m_Solutions = Nothing
        Me.m_app = Nothing
        Me.m_Portal = Nothing
    End Sub

    ''' <summary>
    ''' Disposes the solution caches and shrinks the item array back to its initial size, but only
    ''' if it has grown.
    ''' </summary>
    Friend Sub Clear()
        For Each dic As DictionaryEntry In Me.m_Solutions
            DirectCast(dic.Value, SolutionTranslationCache).Dispose()
        Next
        If Me.m_Items.GetUpperBound(0) > m_OverHead Then
            Me.m_Items = New TranslationCacheItem(m_OverHead) {}
        End If
        Me.m_Count = 0
        Me.m_IDs = New Hashtable
        Me.m_Solutions = New Hashtable
    End Sub

    Public ReadOnly Property CaptionCount() As Integer
        Get
            Return Me.m_CaptionCount
        End Get
    End Property

    ''' <summary>
    ''' Returns a default record (ID 0) when ID is 0 or unknown, because the getter then ends
    ''' without assigning a value.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal ID As Long) As TranslationCacheItem
        Get
            If Not ID = 0 AndAlso Me.m_IDs.ContainsKey(ID) Then
                Return Me.m_Items(CInt(Me.m_IDs.Item(ID)))
            End If
        End Get
    End Property

    ''' <summary>
    ''' Searches only the given solution, so no fallback to other solutions happens. A key starting
    ''' with "*" is matched against suffix patterns. Returns a default record on a miss.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Key As String, ByVal BusinessSolutionGUID As String) As TranslationCacheItem
        Get
            If Not BusinessSolutionGUID = "" Then
                If Me.m_Solutions.ContainsKey(BusinessSolutionGUID) Then
                    'value was not found yet - check only in the current solution
                    Key = Key.ToLower(CultureInfo.InvariantCulture)
                    Dim x As Integer = CType(Me.m_Solutions.Item(BusinessSolutionGUID), SolutionTranslationCache).GetKeyIndex(Key)
                    If x > -1 Then
                        Return Me.m_Items(x)
                    End If
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Tries every solution. A non-exact hit is kept but searching continues, and the first exact
    ''' hit ends the loop. Hashtable enumeration order is unspecified, so which non-exact hit
    ''' survives is not fixed.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Key As String) As TranslationCacheItem
        Get
            Key = Key.ToLower(CultureInfo.InvariantCulture)

            'value was not found yet - check without including the solutions definitions
            Dim x As Integer = -1, deIterator As DictionaryEntry
            Dim enumhs As Collections.IDictionaryEnumerator = Me.m_Solutions.GetEnumerator
            While enumhs.MoveNext
                deIterator = DirectCast(enumhs.Current, DictionaryEntry)
                Dim matchedexactly As Boolean = False
                x = CType(deIterator.Value, SolutionTranslationCache).GetFieldTranslationIndex(Key, matchedexactly)
                If Not x = -1 Then
                    Item = Me.m_Items(x)
                    If matchedexactly Then Exit While
                End If
            End While
        End Get
    End Property
    ''' <summary>
    ''' Inserts a new record or replaces one with the same ID. Loaded is True when records come from
    ''' the cache file.
    ''' </summary>
    Friend Sub Add(ByVal TCI As TranslationCacheItem, ByVal BusinessSolutionGUID As String, ByVal Loaded As Boolean)
        If TCI.m_ID = 0 Then Throw New ArgumentException("the ID must not be zero")
        If BusinessSolutionGUID = "" Then Throw New ArgumentException("SolutionGUID must not be empty")

        Dim i As Integer = -1
        Dim solCache As SolutionTranslationCache
        If Me.m_Solutions.ContainsKey(BusinessSolutionGUID) Then
            solCache = CType(Me.m_Solutions.Item(BusinessSolutionGUID), SolutionTranslationCache)
        Else
            solCache = New SolutionTranslationCache(Me)
            Me.m_Solutions.Add(BusinessSolutionGUID, solCache)
        End If

        ' Replacing an existing ID: first remove the old field's entry from this solution's table,
        ' but only if it still points at this slot, so an entry owned by another record is left
        ' alone.
        If Me.m_IDs.ContainsKey(TCI.m_ID) Then
            'found already
            i = CInt(Me.m_IDs.Item(TCI.m_ID))
            'removes the Like value first
            If Not Me.m_Items(i).m_Field = "" Then
                If Me.m_Items(i).m_Field.StartsWith("*") Then
                    If CInt(solCache.m_HTLike.Item(Me.m_Items(i).m_Field.ToLower(CultureInfo.InvariantCulture).TrimStart("*".ToCharArray))) = i Then
                        solCache.m_HTLike.Remove(Me.m_Items(i).m_Field.ToLower(CultureInfo.InvariantCulture).TrimStart("*".ToCharArray))
                    End If
                Else
                    If CInt(solCache.m_HTKey.Item(Me.m_Items(i).m_Field.ToLower(CultureInfo.InvariantCulture))) = i Then
                        solCache.m_HTKey.Remove(Me.m_Items(i).m_Field.ToLower(CultureInfo.InvariantCulture))
                    End If
                End If
            End If
            Me.m_Items(i) = TCI
        Else
            i = Me.AddToArray(TCI, BusinessSolutionGUID)
        End If
        If Not i = -1 Then

            ' Fields that are empty or made only of stars are not indexed. When an entry already
            ' exists, the first registered record keeps the field.
            If Not Me.m_Items(i).m_Field.TrimStart("*".ToCharArray) = "" Then
                If Me.m_Items(i).m_Field.StartsWith("*") Then
                    If solCache.m_HTLike.ContainsKey(Me.m_Items(i).m_Field.ToLower(CultureInfo.InvariantCulture).TrimStart("*".ToCharArray)) = False Then
                        solCache.m_HTLike.Add(Me.m_Items(i).m_Field.ToLower(CultureInfo.InvariantCulture).TrimStart("*".ToCharArray), i)
                    End If
                Else
                    If solCache.m_HTKey.ContainsKey(Me.m_Items(i).m_Field.ToLower(CultureInfo.InvariantCulture)) = False Then
                        solCache.m_HTKey.Add(Me.m_Items(i).m_Field.ToLower(CultureInfo.InvariantCulture), i)
                    End If
                End If
            End If
            If Not Loaded Then SetTempCurrentCaption(i)
            Me.m_Items(i).m_SolutionGuid = BusinessSolutionGUID
            m_Portal.RaiseTranslationChanged(m_Items(i).ID, m_Items(i).Field)
        End If

    End Sub

    Friend Sub SetTempCurrentCaption(ByVal Index As Integer)

    End Sub

    Friend Sub SetTempCurrentCaptions()

    End Sub
    ''' <summary>
    ''' Grows the array by m_OverHead when the next slot would exceed it. For example, with an upper
    ''' bound of 100 and m_Count 101, it grows to an upper bound of 200. Returns the new slot's
    ''' index.
    ''' </summary>
    Private Function AddToArray(ByVal TCI As TranslationCacheItem, ByVal BusinessSolutionGUID As String) As Integer
        If Me.m_Items.GetUpperBound(0) < Me.m_Count Then
            ReDim Preserve Me.m_Items(Me.m_Items.GetUpperBound(0) + Me.m_OverHead)
        End If
        TCI.m_SolutionGuid = BusinessSolutionGUID
        Me.m_Items(Me.m_Count) = TCI
        Me.m_IDs.Add(TCI.m_ID, Me.m_Count)
        Dim solCache As SolutionTranslationCache
        If Me.m_Solutions.ContainsKey(BusinessSolutionGUID) Then
            solCache = CType(Me.m_Solutions.Item(BusinessSolutionGUID), SolutionTranslationCache)
        Else
            solCache = New SolutionTranslationCache(Me)
            Me.m_Solutions.Add(BusinessSolutionGUID, solCache)
        End If
        Me.m_Count += 1
        Return Me.m_Count - 1
    End Function

    Public Function ContainsTranslation(ByVal Key As String, Optional ByVal BusinessSolutionGUID As String = "") As Boolean

        If Key Is Nothing Then Return False
        Return Me.GetFieldTranslationIndex(Key.ToLower(CultureInfo.InvariantCulture), BusinessSolutionGUID) >= 0
    End Function
    ''' <summary>
    ''' Search order is the requested solution, then the other solutions, then the system solution.
    ''' An exact key in any of them returns at once. Otherwise each solution contributes its longest
    ''' matching suffix, and a later solution only replaces the result with a strictly longer one.
    ''' For example, for "supplier_text", "text" in the first solution loses to "_text" in a later
    ''' one.
    ''' </summary>
    Private Function GetFieldTranslationIndex(ByVal Key As String, ByVal BusinessSolutionGUID As String) As Integer
        'Key=Supplier_Text

        'getting all solutions that need to be searched for the caption
        Dim solCaches(Me.m_Solutions.Count - 1) As SolutionTranslationCache
        Dim n As Integer = 0
        'First the current business solution
        If String.IsNullOrEmpty(BusinessSolutionGUID) = False Then
            If Me.m_Solutions.ContainsKey(BusinessSolutionGUID) Then
                solCaches(n) = CType(Me.m_Solutions.Item(BusinessSolutionGUID), SolutionTranslationCache)
                n += 1
            End If
        End If
        'Then all other business solutions except the system
        Dim de As DictionaryEntry
        Dim enumhs As Collections.IDictionaryEnumerator = Me.m_Solutions.GetEnumerator
        While enumhs.MoveNext
            de = DirectCast(enumhs.Current, DictionaryEntry)
            If Not CStr(de.Key) = BusinessSolutionGUID AndAlso Not CStr(de.Key) = SystemSolutionGUID Then
                solCaches(n) = CType(de.Value, SolutionTranslationCache)
                n += 1
            End If
        End While
        'Finally the system (default) solution
        If Not BusinessSolutionGUID = SystemSolutionGUID AndAlso Me.m_Solutions.ContainsKey(SystemSolutionGUID) Then
            solCaches(n) = CType(Me.m_Solutions.Item(SystemSolutionGUID), SolutionTranslationCache)
            n += 1
        End If

        'value was not found yet - check without including the solutions definitions
        Dim iLenght As Integer = 0, iLeft As Integer = -1
        For j As Integer = 0 To n - 1
            Dim solCache As SolutionTranslationCache = solCaches(j)
            If solCache.m_HTKey.ContainsKey(Key) Then
                Dim iIndex As Integer = CInt(solCache.m_HTKey.Item(Key))
                MarkTranslationAsUsed(iIndex)
                Return iIndex
            End If
            If Not Key.IndexOf(" ") >= 0 Then
                Dim sLike As String = "", sLeft As String = "", iLeftx As Integer = -1
                ' Tries suffixes from the whole key down to its last two characters. The first hit
                ' is the longest one for this solution, and it is marked as used even if a longer
                ' suffix from another solution later replaces it.
                For i As Integer = 0 To Key.Length - 2
                    sLike = Key.Substring(i, Key.Length - i)
                    Dim res As Object = solCache.m_HTLike.Item(sLike)
                    If Not res Is Nothing Then
                        iLeftx = CInt(res)
                        MarkTranslationAsUsed(iLeftx)
                        sLeft = sLike
                        Exit For
                    End If
                Next
                If sLeft.Length > iLenght Then
                    iLeft = iLeftx
                    iLenght = sLeft.Length
                End If
            End If
            solCache = Nothing
        Next
        Return iLeft
    End Function

    ''' <summary>
    ''' Looks up TranslationPrefix &amp; Caption through the portal's Translation object. On a miss,
    ''' or when Caption is empty, the caption is returned unchanged.
    ''' </summary>
    Friend Function GetFieldTranslation(ByVal Caption As String, ByVal TranslationPrefix As String, ByVal BusinessSolutionGUID As String) As String
        If Not Caption = "" Then
            Dim res As String = m_Portal.Translation.GetFieldCurrentCaption(TranslationPrefix & Caption, BusinessSolutionGUID)
            If Not res = NO_TRANSLATION_FOUND Then Caption = res
        End If
        Return Caption
    End Function

    Public Shared ReadOnly NO_TRANSLATION_FOUND As String = "NO_TRANSLATION_FOUND"

    ''' <summary>
    ''' Returns NO_TRANSLATION_FOUND when translation is not found
    ''' </summary>
    Public Function GetFieldCurrentCaption(ByVal Key As String, Optional ByVal BusinessSolutionGUID As String = "") As String
        Dim i As Integer = Me.GetFieldTranslationIndex(Key.ToLower(CultureInfo.InvariantCulture), BusinessSolutionGUID)
        If Not i = -1 Then
            Return Me.m_Items(i).m_TempCurrentCaption
        Else
            Return NO_TRANSLATION_FOUND
        End If
    End Function

    ''' <summary>
    ''' Like GetFieldCurrentCaption, but returns "" on a miss instead of the sentinel.
    ''' </summary>
    Friend Function GetFieldCurrentCaptionOrKey(ByVal Key As String, Optional ByVal BusinessSolutionGUID As String = "") As String
        Key = Key.ToLower(CultureInfo.InvariantCulture)
        Dim i As Integer = Me.GetFieldTranslationIndex(Key, BusinessSolutionGUID)
        If Not i = -1 Then
            Return Me.m_Items(i).m_TempCurrentCaption
        End If
        Return ""
    End Function

    ''' <summary>
    ''' For a language other than the user's current one, the record is resolved here. Its text is
    ''' then read from the portal cache by ID, which requires Language to be a numeric string.
    ''' </summary>
    Public Function GetFieldCaption(ByVal Key As String, ByVal Language As String, Optional ByVal BusinessSolutionGUID As String = "") As String
        If Key = "" Then Return ""
        Key = Key.ToLower(CultureInfo.InvariantCulture)
        If Not Language = Me.m_Portal.RealUser.CurrentLanguage Then
            'if it's a different language, then the values of the current cache items are not available
            'and so we can't use Hashtables
            'if the current language is the language was requested, then the current caption is already loaded
            'and can be directly  obtained by caling GetFieldCaption
            Dim i As Integer = Me.GetFieldTranslationIndex(Key, BusinessSolutionGUID)
            If i >= 0 Then
                Dim TRID As Long = Me.m_Items(i).ID
                'check the cache to avoid opening the RDS for every translation (small difference between loaded values and not loaded but ok)
                Return m_Portal.Cache.GetItemText(CInt(Language), TRID, "[{Translation_Caption[{CurrentLanguage}]}]")
            Else
                Return NO_TRANSLATION_FOUND
            End If
        Else
            Return GetFieldCurrentCaption(Key, BusinessSolutionGUID)
        End If
    End Function

    ''' <summary>
    ''' Any deleted item ID is passed on to Remove. IDs that are not translations are ignored there.
    ''' </summary>
    Private Sub m_app_ItemDelete(ByVal ItemID As Long, ByVal boi As OblaTec.BW2Browser.Infos.BusinessObjectInfo) Handles m_app.ItemDelete
        Me.Remove(ItemID)
    End Sub
    ''' <summary>
    ''' Removes the field's entry from every solution table where it still points at this slot. The
    ''' slot is then reset to a default record, but m_Count is not reduced, so the slot is not
    ''' reused.
    ''' </summary>
    Friend Sub Remove(ByVal ID As Long)
        If Not Me.m_IDs.ContainsKey(ID) Then Return
        Dim i As Integer = CInt(Me.m_IDs.Item(ID))
        Dim tc As TranslationCacheItem = Me.m_Items(i)
        Dim sFld As String = If(tc.m_Field Is Nothing, "", tc.m_Field.ToLower(CultureInfo.InvariantCulture))

        Dim sol As SolutionTranslationCache
        Dim de As DictionaryEntry
        Dim enumhs As Collections.IDictionaryEnumerator = Me.m_Solutions.GetEnumerator
        While enumhs.MoveNext
            de = DirectCast(enumhs.Current, DictionaryEntry)
            sol = DirectCast(de.Value, SolutionTranslationCache)
            ' The field's key or suffix entry is removed from the tables of every solution
            ' where it points to this item.
            If sFld.StartsWith("*") Then
                If CInt(sol.m_HTLike.Item(sFld.Substring(1))) = i Then sol.m_HTLike.Remove(sFld.Substring(1))
            Else
                If CInt(sol.m_HTKey.Item(sFld)) = i Then sol.m_HTKey.Remove(sFld)
            End If
        End While
        Me.m_Items(i) = Nothing
        Me.m_IDs.Remove(ID)
        m_Portal.RaiseTranslationChanged(ID, tc.m_Field)
        m_invalidated = True
    End Sub

    ''' <summary>
    ''' One two-digit code per user language, in order. For example, languages 1 and 7 give
    ''' "0107.tcache" in the user's Cache folder.
    ''' </summary>
    Friend ReadOnly Property Filename() As String
        Get
            Dim s As String = ""
            For i As Integer = 0 To m_Portal.User.LanguagesCount - 1
                s &= Format(m_Portal.User.m_Languages(i), "00")
            Next
            Return m_Portal.UserPath & "Cache\" & s & ".tcache"
        End Get
    End Property
    Friend Overloads Sub SaveIfInvalid()
        If m_invalidated Then Me.Save()
    End Sub
    ''' <summary>
    ''' Writes the marker -1L followed by 0, then the format version, the max version and the
    ''' solution count. Each solution is then written as its GUID, an entry count and its records,
    ''' exact-table records first and suffix-table records after. Load checks the marker to
    ''' recognize this format.
    ''' </summary>
    Friend Sub Save()
        If File.Exists(Filename) Then File.Delete(Filename)
        Dim fs As New FileStream(Filename, FileMode.Create, FileAccess.Write)
        Dim bw As New BinaryWriter(fs)
        bw.Write(-1L)  'max version
        bw.Write(0)  'number of solutions = 0 to identify an expired cache
        bw.Write(CacheVersion)
        bw.Write(m_MaxVersion)

        Dim de As DictionaryEntry, s As SolutionTranslationCache
        bw.Write(Me.m_Solutions.Count)
        Dim enumhs As Collections.IDictionaryEnumerator = Me.m_Solutions.GetEnumerator, tci As TranslationCacheItem, dei As DictionaryEntry
        While enumhs.MoveNext
            de = DirectCast(enumhs.Current, DictionaryEntry)
            s = DirectCast(de.Value, SolutionTranslationCache)
            bw.Write(CStr(de.Key))
            bw.Write(s.m_HTKey.Count + s.m_HTLike.Count)
            Dim enumKey As Collections.IDictionaryEnumerator = s.m_HTKey.GetEnumerator
            While enumKey.MoveNext
                dei = DirectCast(enumKey.Current, DictionaryEntry)
                tci = Me.m_Items(CInt(dei.Value))
                tci.WriteToStream(bw, Me.m_CaptionCount)
            End While
            Dim enumLike As Collections.IDictionaryEnumerator = s.m_HTLike.GetEnumerator
            While enumLike.MoveNext
                dei = DirectCast(enumLike.Current, DictionaryEntry)
                tci = Me.m_Items(CInt(dei.Value))
                tci.WriteToStream(bw, Me.m_CaptionCount)
            End While
        End While
        bw.Close()
        fs.Close()
        m_invalidated = False
    End Sub

    ''' <summary>
    ''' A missing file just resets m_MaxVersion to -1. Records are added with Loaded=True, so Add
    ''' raises a change notification for each of them.
    ''' </summary>
    Friend Sub Load()
        Clear()
        If Not File.Exists(Filename) Then
            m_MaxVersion = -1
            Return
        End If

        Dim fs As New FileStream(Filename, FileMode.Open, FileAccess.Read, FileShare.Read)
        Dim br As New BinaryReader(fs)
        Dim tci As New TranslationCacheItem
        Try
            Me.m_MaxVersion = br.ReadInt64
            Dim sol As SolutionTranslationCache
            Dim SolutionsCount As Integer = br.ReadInt32
            ' Files without the -1/0 marker are an older format. Such a file is deleted and
            ' reported as expired. A file with a version below RequiredCacheVersion is also
            ' reported as expired, but it is kept.
            If Me.m_MaxVersion = -1 AndAlso SolutionsCount = 0 Then
                'new cache instructions
                If br.ReadInt32 < RequiredCacheVersion Then
                    br.Close()
                    fs.Close()
                    Throw New BW2Exception("Cache expired")
                End If
                Me.m_MaxVersion = br.ReadInt64
                SolutionsCount = br.ReadInt32
            Else
                'old type of caches, without cache instructions
                Me.Clear()
                Me.m_MaxVersion = -1
                br.Close()
                fs.Close()
                File.Delete(Filename)
                Throw New BW2Exception("Cache expired")
            End If

            Dim i As Integer, j As Integer
            Dim strSolutionGUID As String
            For i = 0 To SolutionsCount - 1
                strSolutionGUID = br.ReadString
                Dim CacheSize As Integer = br.ReadInt32
                sol = New SolutionTranslationCache(Me)
                Me.m_Solutions.Add(strSolutionGUID, sol)

                ' Makes room for this solution's records in one step before they are added.
                ReDim Preserve Me.m_Items(Me.m_Items.GetUpperBound(0) + CacheSize)
                For j = 0 To CacheSize - 1
                    ' The same structure is reused for every record. ReadFromStream overwrites all
                    ' serialized fields, and Add copies the value into the array.
                    tci.ReadFromStream(br, Me.m_CaptionCount)
                    Me.Add(tci, strSolutionGUID, True)
                Next
            Next
            br.Close()
            fs.Close()
        Catch ex As Exception
            Try
                br.Close()
            Catch
            End Try
            Try
                fs.Close()
            Catch
            End Try
            m_Portal.m_Trace.BW2Trace(ex, Me)
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Appends one line to a text file in the application's startup folder.
    ''' </summary>
    Private Sub WriteNotFound1(ByVal s As String)
        Dim sw As New StreamWriter(m_Portal.Application.StartupPath & "\translationsnotfound.txt", True)
        sw.WriteLine(s)
        sw.Close()
    End Sub

    ''' <summary>
    ''' Only runs when the index is in range and the registry flag is on. It sets
    ''' Translation_ActiveBySystem for the record's ID in its own transaction. If the update fails,
    ''' the ID is not recorded, so a later lookup tries again. All errors are swallowed so lookups
    ''' never fail because of this step.
    ''' </summary>
    Private Sub MarkTranslationAsUsed(ByVal TranslationIndex As Integer)
        Try
            If TranslationIndex >= 0 AndAlso TranslationIndex <= Me.m_Items.GetUpperBound(0) AndAlso Me.m_Portal.RegistryEntryBoolean("e14db281-629d-4e70-85c0-e4b116355ae0") Then
                Dim tid As Long = Me.m_Items(TranslationIndex).ID
                If Not m_htMarkedTranslations.ContainsKey(tid) Then
                    Dim script As DBScript = m_Portal.CreateDBScript
                    Try
                        script.AddBeginTransaction()
                        script.AddCommitAllTransactionsOnExecute()
                        script.AddSQL("UPDATE tbw2Translations SET Translation_ActiveBySystem=1 WHERE Translation_ID=" & CStr(tid))
                        script.Execute()
                    Finally
                        script.Dispose()
                        script = Nothing
                    End Try
                    m_htMarkedTranslations.Item(tid) = tid
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub


End Class
