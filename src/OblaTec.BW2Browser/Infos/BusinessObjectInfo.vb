' Holds the configuration of one business object type and turns it into display text and cache
' SQL. ReadValues fills it from two configuration tables (scalar columns in tb(0), binary blobs in
' tb(1)); OnWriteToStream and OnReadFromStream persist the same state in a fixed binary order.
' Both loaders end with PreCompileFormats, which turns the short, medium, long and drop-down cache
' formats into token arrays. TranslateCache then renders a Cache.CacheItem's Values through those
' tokens, where a token's integer is the position of a name in the cached-property list.
' CreateCacheEntries and CreateCacheEntry instead turn the same formats into SQL expressions that
' fill tbw2ItemCache once per language.
Imports System.Globalization
Imports System.Text
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Infos
''' <summary>
''' Sorting instances through IComparable orders them by translated caption, not by code or ID.
''' </summary>
Public Class BusinessObjectInfo
    Inherits StreamBasedInfo
    Implements IBrowseable
    Implements OblaTec.BW2Browser.Forms.IntelliSensePropertyProvider
    Implements System.IComparable

    ''' <summary>
    ''' Set by ReadValues when the cached property list or the cache filter text differs from the
    ''' previous load; nothing in this class resets it.
    ''' </summary>
    Friend m_CachedPropertiesChanged As Boolean = False

    Friend Sub New(ByVal Infos As BusinessObjectInfos, ByVal ID As Long, ByVal GUID As String, ByVal Version As Long)
        MyBase.New(Infos, ID, GUID, Version)
    End Sub

    Friend Sub New(ByVal Infos As BusinessObjectInfos)
        MyBase.New(Infos)
    End Sub

    ''' <summary>
    ''' Returns the layout blob that ReadValues stored under the name "layout" with
    ''' SaveAdditionalFile; OnDelete removes it again.
    ''' </summary>
    Public Function LoadLayout() As Byte()
        Return LoadAdditionalFile("layout", "BW2Layout")
    End Function


    ''' <summary>
    ''' Same storage as LoadLayout, but for the blob read from the "BrowseLayout" column and stored
    ''' as "browse".
    ''' </summary>
    Friend Function LoadBrowseLayout() As Byte()
        Return LoadAdditionalFile("browse", "BW2Layout")
    End Function

    ''' <summary>
    ''' Private interface implementation that forwards to the Friend method, so IBrowseable callers
    ''' and callers inside the assembly read the same file.
    ''' </summary>
    Private Function LoadBrowseLayoutInterface() As Byte() Implements IBrowseable.LoadBrowseLayout
        Return LoadBrowseLayout()
    End Function

#Region "General Properties"

    ''' <summary>
    ''' Set only through SetBrowserClass and exposed twice, as BrowserClass and ClassName;
    ''' DeleteItem uses an empty value to skip the reflective OnDeleteItem call.
    ''' </summary>
    Private m_BrowserClass As String
    Friend m_CachedPropertiesString As String
    ''' <summary>
    ''' One entry per name in m_CachedPropertiesString, in the same order; an entry's index is the
    ''' column index used on Cache.CacheItem.Values and in the compiled format tokens.
    ''' </summary>
    Friend m_CachedProperties(-1) As CachedPropertyInfo
    ''' <summary>
    ''' Index of the cached column holding a business solution GUID, or -1 when there is none;
    ''' caption-key tokens are translated only when it is 0 or more.
    ''' </summary>
    Friend m_CachedSolutionGUIDIndex As Integer = -1

    ''' <summary>
    ''' Name is the raw entry from the semicolon list; IsStreamProperty is not persisted and is
    ''' recomputed from the "stream_" prefix on every load.
    ''' </summary>
    Friend Structure CachedPropertyInfo
        Dim Name As String
        Dim DataType As BusinessProperty.BusinessPropertyDataTypeEnum
        Dim Type As CachedPropertyType
        Dim IsStreamProperty As Boolean
    End Structure

    ''' <summary>
    ''' CaptionKey columns are rendered through the translation cache; a BusinessSolutionGUID column
    ''' supplies the solution GUID for that lookup.
    ''' </summary>
    Friend Enum CachedPropertyType As Byte
        Normal
        CaptionKey
        BusinessSolutionGUID
    End Enum

    ''' <summary>
    ''' Default display formats, already passed through ReplaceCacheFormat so placeholders use the
    ''' "[{Name}]" form; an empty medium format disables cache-table generation in
    ''' CreateCacheEntries and CreateCacheEntry.
    ''' </summary>
    Friend m_CacheDefaultFormatShort As String = ""
    Friend m_CacheDefaultFormatMedium As String = ""
    Friend m_CacheDefaultFormatLong As String = ""
    Friend m_CacheDefaultFormatDropDown As String = ""
    ''' <summary>
    ''' Recomputed by Validate; true when a property without a field could not be found in the
    ''' configuration.
    ''' </summary>
    Friend m_Invalid As Boolean = False
    ''' <summary>
    ''' Ten free-text tags filled from columns Tag01 to Tag10; index 0 holds Tag01.
    ''' </summary>
    Private m_tags(9) As String

    Private m_Code As String
    Private m_ItemTables As String
    Friend m_CaptionKey As String
    Friend m_PictureID As String
    Private m_LockMethod As ItemLockMethod
    Private m_TrackMutationsType As OblaTec.BW2Global.TrackMutationType
    Private m_TrackReads As Boolean
    ''' <summary>
    ''' Overview is also the value ReadValues falls back to when the Type column cannot be read as a
    ''' byte.
    ''' </summary>
    Private m_Type As ObjectType = ObjectType.Overview
    Friend m_PortalStorageGroupGUID As String
    Private m_SecurityGroupGUID As String
    ''' <summary>
    ''' GUIDs of content groups read from the TableContentGroups blob; IsInGroup, GetGroupIDs and
    ''' GetGroupIDsSQLConform all iterate over this array.
    ''' </summary>
    Friend m_Groups(-1) As String

    ''' <summary>
    ''' Parsed from "PropertyDefinitionSources", where each semicolon entry holds three
    ''' comma-separated field names in this order.
    ''' </summary>
    Friend Structure UserStreamPropertyDefinition
        Dim DefSourceField As String
        Dim ParentDefinitionField As String
        Dim ValueField As String
    End Structure
    Friend m_UserStreamProps(-1) As UserStreamPropertyDefinition
    ''' <summary>
    ''' Created with this instance as owner, then filled from bytes or from a stream by the loaders.
    ''' </summary>
    Friend m_ActionInfos As New ActionInfos(Me)
    Friend m_PropertyInfos As New PropertyInfos
    Friend m_StreamPropertyInfos As New PropertyInfos
    Friend m_CalculatedPropertyInfos As New PropertyInfos
    Friend m_AllowServerEventsLockUnLock As Boolean = False
    Friend m_AllowServerEventsCreateUpdateDelete As Boolean = False
    Friend m_ExportDataStyle As ExportDataStyle = ExportDataStyle.None
    Friend m_ExportSQLWhere As String = ""
    ''' <summary>
    ''' Starts false, but ReadValues sets it to true before reading the optional IsCustomizable
    ''' column, so a missing column means customizable.
    ''' </summary>
    Friend m_IsCustomizable As Boolean = False

    Public Enum ObjectType As Byte
        Overview
        ''' <summary>
        ''' Only Databound objects get rows in tbw2ItemCache; CreateAllCacheEntries,
        ''' CreateCacheEntries and CreateCacheEntry skip the other kinds.
        ''' </summary>
        Databound
        ''' <summary>A dialog: its items are shown and filled in but never stored.</summary>
        Dialog
        ' Object kinds that OblaTec.BusinessSuite tests for.
        Message
        Folder
    End Enum

    ''' <summary>
    ''' When the LockMethod column cannot be converted, ReadValues falls back to Pessimistic.
    ''' </summary>
    Public Enum ItemLockMethod As Byte
        NoLocks
        Pessimistic
        Optimistic
    End Enum

    ''' <summary>
    ''' Read from the optional ExportDataStyle column as an integer; None when missing or
    ''' unreadable.
    ''' </summary>
    Public Enum ExportDataStyle As Byte
        None
        Synchronize
        OptionalImport
        ImportWithoutOverride
        SynchronizeNoLocalDelete
    End Enum

    ''' <summary>
    ''' Resolves the storage group GUID to use for a solution: a GUID that belongs to the solution
    ''' is returned unchanged, a solution with one group returns that group, and a solution with
    ''' several returns the first whose name starts with "default" (any case), otherwise the input
    ''' GUID.
    ''' </summary>
    Friend Shared Function ValidateStorageGroup(p As Portal, SolutionGUID As String, GUID As String) As String
        ' Sized for every storage group of the portal, but only the ones belonging to SolutionGUID
        ' are copied to the front, with i counting them.
        Dim Infos(p.ConfigurationInfo.StorageGroupInfos.m_IDs.Count - 1) As StorageGroupInfo
        Dim i As Integer
        For Each DE As DictionaryEntry In p.ConfigurationInfo.StorageGroupInfos.m_IDs
            Dim ID As Long = CLng(DE.Key)
            If p.ConfigurationInfo.StorageGroupInfos.Item(ID).BusinessSolutionGUID = SolutionGUID Then
                Infos(i) = p.ConfigurationInfo.StorageGroupInfos.Item(ID)
                ' Finding the requested GUID resets the count to 0 so neither branch below
                ' replaces it.
                If Infos(i).GUID = GUID Then
                    i = 0
                    Exit For
                End If
                i += 1
            End If
        Next
        ' Example: two groups for the solution named "Archive" and "Default data", and a GUID that
        ' matches neither; i is 2, so the loop below picks "Default data".
        If i = 1 Then
            GUID = Infos(0).GUID
        ElseIf i > 1 Then
            For n As Integer = 0 To i - 1
                If Infos(n).Name.StartsWith("default", StringComparison.InvariantCultureIgnoreCase) Then
                    GUID = Infos(n).GUID
                    Exit For
                End If
            Next
        End If
        Return GUID
    End Function

    Public ReadOnly Property Code() As String Implements IBrowseable.Code
        <DebuggerStepThrough()> Get
            Return m_Code
        End Get
    End Property

    Public ReadOnly Property PictureKey() As String
        <DebuggerStepThrough()> Get
            Return m_PictureID
        End Get
    End Property

    ''' <summary>
    ''' Looks up m_CaptionKey in the translation cache for this object's solution; an empty result,
    ''' the NO_TRANSLATION_FOUND marker or any exception all fall back to Code, so the property
    ''' always yields a string as long as Code is set.
    ''' </summary>
    Public ReadOnly Property CurrentCaption() As String
        <DebuggerStepThrough()> Get
            Try
                Dim s As String = Portal.Translation.GetFieldCurrentCaption(m_CaptionKey, m_BusinessSolutionGUID)
                If s = TranslationCache.NO_TRANSLATION_FOUND OrElse s = "" Then Return Code Else Return s
            Catch
                Return Code
            End Try
        End Get
    End Property

    Public ReadOnly Property CaptionKey() As String
        <DebuggerStepThrough()> Get
            Return m_CaptionKey
        End Get
    End Property

    Public Overrides ReadOnly Property ID() As Long Implements IBrowseable.ID
        <DebuggerStepThrough()> Get
            Return MyBase.ID
        End Get
    End Property

    Public Overrides ReadOnly Property GUID() As String Implements IBrowseable.GUID
        <DebuggerStepThrough()> Get
            Return MyBase.GUID
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base member only to attach the IBrowseable implementation; the value still comes
    ''' from the base class.
    ''' </summary>
    Public Shadows ReadOnly Property BusinessSolutionGUID() As String Implements IBrowseable.BusinessSolutionGUID
        <DebuggerStepThrough()> Get
            Return MyBase.BusinessSolutionGUID
        End Get
    End Property

    Public ReadOnly Property Tables() As String Implements IBrowseable.Tables
        <DebuggerStepThrough()> Get
            Return m_ItemTables
        End Get
    End Property

    Public ReadOnly Property Type() As ObjectType
        <DebuggerStepThrough()> Get
            Return m_Type
        End Get
    End Property

    ''' <summary>
    ''' A per-portal override table keyed by this object's GUID wins over the configured security
    ''' group; a missing entry converts to Nothing and falls through.
    ''' </summary>
    Public ReadOnly Property SecurityGroupGUID() As String
        <DebuggerStepThrough()> Get
            Dim s As String = CStr(Portal.m_OverrideSecGroups(GUID))
            If s IsNot Nothing Then Return s
            Return m_SecurityGroupGUID
        End Get
    End Property

    Friend ReadOnly Property BrowserClass() As String
        <DebuggerStepThrough()> Get
            Return m_BrowserClass
        End Get
    End Property

    Public ReadOnly Property ClassName() As String
        <DebuggerStepThrough()> Get
            Return m_BrowserClass
        End Get
    End Property

    ''' <summary>
    ''' Asks the portal's application for the runtime type registered under this object's ID.
    ''' </summary>
    Public ReadOnly Property GetPatchedType As System.Type
        Get
            Return m_Infos.Portal.Application.BusinessItems.GetObjectType(ID)
        End Get
    End Property

    Friend ReadOnly Property LockMethod() As ItemLockMethod
        <DebuggerStepThrough()> Get
            Return m_LockMethod
        End Get
    End Property


    Public ReadOnly Property TrackMutations() As BW2Global.TrackMutationType
        <DebuggerStepThrough()> Get
            Return m_TrackMutationsType
        End Get
    End Property


    Public ReadOnly Property PortalStorageGroupGUID() As String
        <DebuggerStepThrough()> Get
            Return m_PortalStorageGroupGUID
        End Get
    End Property

    Public ReadOnly Property CacheDefaultFormatShort() As String
        <DebuggerStepThrough()> Get
            Return m_CacheDefaultFormatShort
        End Get
    End Property

    Public ReadOnly Property CacheDefaultFormatMedium() As String
        <DebuggerStepThrough()> Get
            Return m_CacheDefaultFormatMedium
        End Get
    End Property

    Public ReadOnly Property CacheDefaultFormatLong() As String
        <DebuggerStepThrough()> Get
            Return m_CacheDefaultFormatLong
        End Get
    End Property

    ''' <summary>
    ''' Falls back from the drop-down format to the long format, then to the medium one, so it
    ''' returns the medium format only when both others are empty.
    ''' </summary>
    Public ReadOnly Property CacheDefaultFormatDropDown() As String
        <DebuggerStepThrough()> Get
            If m_CacheDefaultFormatDropDown = "" Then
                If m_CacheDefaultFormatLong <> "" Then
                    Return m_CacheDefaultFormatLong
                Else
                    Return m_CacheDefaultFormatMedium
                End If
            Else
                Return m_CacheDefaultFormatDropDown
            End If
        End Get
    End Property

    ''' <summary>
    ''' Maps a format name to the stored format, case-insensitively; "" means medium, and any other
    ''' text is returned as is so callers can pass a literal format string instead of a name.
    ''' </summary>
    <DebuggerStepThrough()>
    Public Function GetCacheFormat(Format As String) As String
        Select Case Format.ToLower(Globalization.CultureInfo.InvariantCulture)
            Case "short"
                Return CacheDefaultFormatShort
            Case "", "medium"
                Return CacheDefaultFormatMedium
            Case "long"
                Return CacheDefaultFormatLong
            Case "dropdown"
                Return CacheDefaultFormatDropDown
            Case Else
                Return Format
        End Select
    End Function

    ''' <summary>
    ''' Enum variant of the name lookup; an unhandled enum value returns its name, which then acts
    ''' as a literal format.
    ''' </summary>
    <DebuggerStepThrough()>
    Public Function GetCacheFormat(format As ItemCacheFormat) As String
        Select Case format
            Case ItemCacheFormat.Short
                Return CacheDefaultFormatShort
            Case ItemCacheFormat.Medium
                Return CacheDefaultFormatMedium
            Case ItemCacheFormat.Long
                Return CacheDefaultFormatLong
            Case ItemCacheFormat.DropDown
                Return CacheDefaultFormatDropDown
            Case Else
                Return format.ToString
        End Select
    End Function

    ''' <summary>
    ''' Filter text read with the cached properties; a change in it also sets
    ''' m_CachedPropertiesChanged.
    ''' </summary>
    Friend m_CacheFilter As String = ""
    Public ReadOnly Property CacheFilter() As String
        <DebuggerStepThrough()> Get
            Return m_CacheFilter
        End Get
    End Property

    Public ReadOnly Property CachedProperties() As String
        <DebuggerStepThrough()> Get
            Return m_CachedPropertiesString
        End Get
    End Property

    ''' <summary>
    ''' Wrapping both the list and the name in semicolons makes the test match whole entries only,
    ''' case-insensitively: for "Name;City", "city" matches but "Cit" does not. A miss returns the
    ''' Boolean default, false.
    ''' </summary>
    Public Function IsPropertyCached(ByVal name As String) As Boolean
        If InStr(";" & m_CachedPropertiesString & ";", ";" & name & ";", CompareMethod.Text) > 0 Then
            Return True
        End If
    End Function

    Public ReadOnly Property AllowServerEventsCreateUpdateDelete() As Boolean
        <DebuggerStepThrough()> Get
            Return m_AllowServerEventsCreateUpdateDelete
        End Get
    End Property

    Public ReadOnly Property AllowServerEventsLockUnlock() As Boolean
        <DebuggerStepThrough()> Get
            Return m_AllowServerEventsLockUnLock
        End Get
    End Property

    Public ReadOnly Property Invalid() As Boolean
        <DebuggerStepThrough()> Get
            Return m_Invalid
        End Get
    End Property


    Public ReadOnly Property TrackReads() As Boolean
        <DebuggerStepThrough()> Get
            Return m_TrackReads
        End Get
    End Property

    'returns "" if not solution guid propertyname found
    Public Function GetSolutionGuidPropertyName() As String
        ' The first property outside tbw2items whose browse GUID equals the fixed value and whose
        ' data type is tGUID supplies the name.
        For i As Integer = 0 To PropertyInfos.Count - 1
            Dim pi As PropertyInfo = PropertyInfos(i)
            If String.Equals(pi.m_Table, "tbw2items", StringComparison.InvariantCultureIgnoreCase) = False Then
                If pi.m_BrowseGUID = "fdd6c153-1360-46b2-b4cf-6d31648c4f6c" AndAlso pi.m_DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tGUID Then
                    Return pi.m_Name
                End If
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Builds one array from three lists: plain property names, stream properties and calculated
    ''' properties, each block appended after the previous one with x as the write position.
    ''' </summary>
    Public Function GetPropertyNames() As String()
        Dim s(m_PropertyInfos.Count - 1) As String
        For i As Integer = 0 To m_PropertyInfos.Count - 1
            s(i) = m_PropertyInfos(i).m_Name
        Next
        Dim x As Integer = s.Length
        ' ReDim Preserve grows the array by the stream property count, keeping the names already
        ' written.
        ReDim Preserve s(s.GetUpperBound(0) + m_StreamPropertyInfos.Count)
        Dim sa() As String
        For i As Integer = 0 To m_StreamPropertyInfos.Count - 1
            ' A stream property is named after the last underscore part of its field, so field
            ' "a_b_Values" with name "Color" gives "Values_Color".
            sa = Split(m_StreamPropertyInfos(i).m_Field, "_")
            s(x) = sa(sa.GetUpperBound(0)) & "_" & m_StreamPropertyInfos(i).m_Name
            x += 1
        Next
        ReDim Preserve s(s.GetUpperBound(0) + m_CalculatedPropertyInfos.Count)
        For i As Integer = 0 To m_CalculatedPropertyInfos.Count - 1
            ' Calculated properties get a fixed "CalculatedProperty." prefix to keep them apart
            ' from table columns.
            s(x) = "CalculatedProperty." & m_CalculatedPropertyInfos(i).m_Name
            x += 1
        Next
        Return s
    End Function

    ''' <summary>
    ''' Default property: true when the given GUID is this object's own GUID or one of its content
    ''' group GUIDs. Only the argument is lowercased, so a match needs GUID and m_Groups to hold
    ''' lowercase text.
    ''' </summary>
    Default Public ReadOnly Property IsInGroup(ByVal BOGuid As String) As Boolean
        Get
            BOGuid = BOGuid.ToLower(CultureInfo.InvariantCulture)
            If GUID = BOGuid Then Return True
            For i As Integer = 0 To m_Groups.GetUpperBound(0)
                If m_Groups(i) = BOGuid Then Return True
            Next
            Return False
        End Get
    End Property

    Public ReadOnly Property PropertyInfos() As PropertyInfos
        <DebuggerStepThrough()> Get
            Return m_PropertyInfos
        End Get
    End Property

    Public ReadOnly Property StreamPropertyInfos() As PropertyInfos
        <DebuggerStepThrough()> Get
            Return m_StreamPropertyInfos
        End Get
    End Property

    Public ReadOnly Property CalculatedPropertyInfos() As PropertyInfos
        <DebuggerStepThrough()> Get
            Return m_CalculatedPropertyInfos
        End Get
    End Property

    Public ReadOnly Property ActionInfos() As ActionInfos
        <DebuggerStepThrough()> Get
            Return m_ActionInfos
        End Get
    End Property

    Public ReadOnly Property IsCustomizable() As Boolean
        Get
            Return m_IsCustomizable
        End Get
    End Property

    Public ReadOnly Property ExportStyle() As ExportDataStyle
        Get
            Return m_ExportDataStyle
        End Get
    End Property

    ''' <summary>
    ''' Native means the business solution has no managing portal or is managed by this portal.
    ''' </summary>
    Public ReadOnly Property IsNative As Boolean
        Get
            Dim managingGuid As String = Portal.ConfigurationInfo.BusinessSolutionInfos(BusinessSolutionGUID).ManagingPortalGUID
            Return managingGuid = "" OrElse managingGuid = Portal.GUID
        End Get
    End Property

    ''' <summary>
    ''' Valid indexes are 0 to 9; index 0 is the Tag01 column.
    ''' </summary>
    Public ReadOnly Property Tags(index As Integer) As String
        Get
            Return m_tags(index)
        End Get
    End Property

    Private m_ToolTipXML As String = Nothing
    ''' <summary>
    ''' Loaded from the database on first use and kept; a failed query is swallowed and leaves
    ''' Nothing, so the next access queries again, and ReadValues resets the cache to Nothing.
    ''' </summary>
    Public ReadOnly Property ToolTipXML As String
        Get
            If m_ToolTipXML Is Nothing Then
                Try
                    m_ToolTipXML = CStr(Portal.GetSQLValue("SELECT BusinessObjectInfo_TooltipXML FROM tbw2BusinessObjectInfos WHERE BusinessObjectInfo_ID=" & CStr(ID)))
                Catch

                End Try
            End If
            If m_ToolTipXML Is Nothing Then Return "" Else Return m_ToolTipXML
        End Get
    End Property
    Friend m_FulltextKeywordTables As String = Nothing
    ''' <summary>
    ''' Lazily loaded like ToolTipXML and returned as "" while no value could be loaded.
    ''' </summary>
    Public ReadOnly Property FulltextKeywordTables As String
        Get
            If m_FulltextKeywordTables Is Nothing Then
                Try
                    m_FulltextKeywordTables = CStr(Portal.GetSQLValue("SELECT BusinessObjectInfo_FulltextKeywordTables FROM tbw2BusinessObjectInfos WHERE BusinessObjectInfo_ID=" & CStr(ID)))
                Catch

                End Try
            End If
            If m_FulltextKeywordTables Is Nothing Then Return "" Else Return m_FulltextKeywordTables
        End Get
    End Property

    Friend m_FulltextQueryTemplate As String = Nothing
    ''' <summary>
    ''' The query itself returns '1=1' when the full-text index is suppressed, and "1=1" is also
    ''' returned while no value could be loaded, so callers can always splice the result into a
    ''' WHERE clause.
    ''' </summary>
    Public ReadOnly Property FulltextQueryTemplate As String
        Get
            If m_FulltextQueryTemplate Is Nothing Then
                Try
                    m_FulltextQueryTemplate = CStr(Portal.GetSQLValue("SELECT CASE WHEN BusinessObjectInfo_FulltextIndexSuppressed=1 THEN '1=1' ELSE [BusinessObjectInfo_FulltextQueryTemplate] END FROM tbw2BusinessObjectInfos WHERE BusinessObjectInfo_ID=" & CStr(ID)))
                Catch

                End Try
            End If
            If m_FulltextQueryTemplate Is Nothing Then Return "1=1" Else Return m_FulltextQueryTemplate
        End Get
    End Property

    ''' <summary>
    ''' Reloads the template without the lazy check; on failure the previous value is kept.
    ''' </summary>
    Public Sub UpdateFulltextQueryTemplate()
        Try
            m_FulltextQueryTemplate = CStr(Portal.GetSQLValue("SELECT CASE WHEN BusinessObjectInfo_FulltextIndexSuppressed=1 THEN '1=1' ELSE [BusinessObjectInfo_FulltextQueryTemplate] END FROM tbw2BusinessObjectInfos WHERE BusinessObjectInfo_ID=" & CStr(ID)))
        Catch

        End Try
    End Sub
    ''' <summary>
    ''' Uses the application of Application.CurrentInstance, unlike GetPatchedType, which goes
    ''' through this object's own portal; true when t is the registered type or a base or interface
    ''' of it.
    ''' </summary>
    Public Function IsTypeOf(ByVal t As System.Type) As Boolean
        Dim RefType As System.Type = Application.CurrentInstance.BusinessItems.GetObjectType(ID)
        Return t.IsAssignableFrom(RefType)
    End Function

#End Region

#Region "PreCompile Formats"

    ''' <summary>
    ''' Compiled token arrays keyed case-insensitively by format text, plus the reserved
    ''' "PictureName" entry; formats not compiled in PreCompileFormats are added on first use by the
    ''' Internal translators.
    ''' </summary>
    Friend m_CachedFormatCodes As IDictionary(Of String, Object()) = New Dictionary(Of String, Object())(StringComparer.InvariantCultureIgnoreCase)


    'internal routine to PreCompile Format
    Private Function PreCompileFormat(Format As String) As Object()
        ' Compiles a format into tokens: Integer entries are cached column indexes (negative ones
        ' mean a caption key at index -n-1), String entries are literal text.
        If Format = "" Then Return {}
        ' The empty placeholder "[{}]" is marked with a segment that later splits into three parts
        ' and becomes a single empty string entry.
        Format = Replace(Format, "[{}]", vbCr & "[]" & vbLf & vbLf, , , CompareMethod.Text)
        ' Each known placeholder is wrapped in CR and LF so splitting on CR leaves segments of the
        ' form "index LF following text". Example: with cached properties "Name;City", "[{Name}],
        ' [{City}]" becomes CR "0" LF ", " CR "1" LF.
        For i As Integer = 0 To m_CachedProperties.GetUpperBound(0)
            Dim pn As String = m_CachedProperties(i).Name
            If m_CachedProperties(i).Type = CachedPropertyType.CaptionKey Then
                ' Caption-key columns are encoded as -i-1 so that index 0 stays distinguishable:
                ' column 2 becomes -3.
                Format = Replace(Format, "[{" & pn & "}]", vbCr & CStr(-i - 1) & vbLf, , , CompareMethod.Text)
                ' Stream properties are stored as "stream_X"; Substring(7) drops that
                ' seven-character prefix so a format may also write just "[{X}]".
                If m_CachedProperties(i).IsStreamProperty Then Format = Replace(Format, "[{" & pn.Substring(7) & "}]", vbCr & CStr(-i - 1) & vbLf, , , CompareMethod.Text)
            Else
                Format = Replace(Format, "[{" & pn & "}]", vbCr & CStr(i) & vbLf, , , CompareMethod.Text)
                If m_CachedProperties(i).IsStreamProperty Then Format = Replace(Format, "[{" & pn.Substring(7) & "}]", vbCr & CStr(i) & vbLf, , , CompareMethod.Text)
            End If
        Next

        ' Text before the first placeholder stays the first segment without LF and is kept as a
        ' literal.
        Dim sa() As String = Split(Format, vbCr)
        ' No split means no placeholder was recognized, so the whole format becomes one literal
        ' entry.
        If sa.Length <= 1 Then Return {Format}
        ' Each segment yields at most two entries, so twice the segment count is enough; the array
        ' is trimmed to the real count afterwards.
        Dim obj(sa.Length * 2 + 1) As Object
        Dim nIndex As Integer = 0
        For i As Integer = 0 To sa.GetUpperBound(0)
            If sa(i) <> "" Then
                Dim saX() As String = Split(sa(i), vbLf)
                ' Continuing the example, segment "0" LF ", " gives 0 and ", ", and "1" LF gives 1
                ' plus an empty tail that is skipped, so the result is {0, ", ", 1}.
                If saX.Length = 2 Then
                    obj(nIndex) = CType(saX(0), Integer)
                    nIndex += 1
                    If saX(1) <> "" Then
                        obj(nIndex) = saX(1)
                        nIndex += 1
                    End If
                ElseIf saX.Length = 1 Then
                    obj(nIndex) = sa(i)
                    nIndex += 1
                ElseIf saX.Length = 3 Then
                    obj(nIndex) = ""
                    nIndex += 1
                End If
            End If
        Next
        ' When every segment was empty, nIndex is 0 and this yields an empty array.
        ReDim Preserve obj(nIndex - 1)
        Return obj
    End Function

    ''' <summary>
    ''' Rebuilds the compiled cache from scratch, so it must run after m_CachedProperties and both
    ''' property lists are loaded; both loaders call it last.
    ''' </summary>
    Private Sub PreCompileFormats()
        m_CachedFormatCodes.Clear()
        'SHORT
        m_CachedFormatCodes.Item(If(m_CacheDefaultFormatShort, "")) = PreCompileFormat(m_CacheDefaultFormatShort)
        'MEDIUM
        m_CachedFormatCodes.Item(If(m_CacheDefaultFormatMedium, "")) = PreCompileFormat(m_CacheDefaultFormatMedium)
        'LONG
        m_CachedFormatCodes.Item(If(m_CacheDefaultFormatLong, "")) = PreCompileFormat(m_CacheDefaultFormatLong)
        'DROPDOWN
        m_CachedFormatCodes.Item(If(m_CacheDefaultFormatDropDown, "")) = PreCompileFormat(m_CacheDefaultFormatDropDown)
        'get picturename
        Dim bFound As Boolean = False
        Dim i As Integer
        Dim Vals As Object() = {}
        ' "PictureName" defaults to an empty array, meaning no picture column; it becomes a
        ' one-element array holding a cached column index once a picture-name property is found.
        m_CachedFormatCodes.Item("PictureName") = Vals
        For i = 0 To Me.PropertyInfos.Count - 1
            Dim PI As PropertyInfo = Me.PropertyInfos(i)
            If PI.m_ContentType = PropertyInfo.ContentType.ctPictureName Then
                For index As Integer = 0 To m_CachedProperties.GetUpperBound(0)
                    If String.Compare(m_CachedProperties(index).Name, PI.m_Name, True) = 0 Then
                        ReDim Vals(0)
                        Vals(0) = index
                        m_CachedFormatCodes.Item("PictureName") = Vals
                        bFound = True
                        Exit For
                    End If
                Next
            End If
            If bFound Then Exit For
        Next
        ' Stream properties are checked only when no regular property matched, and are compared to
        ' the cached name as field, underscore, name.
        If bFound = False Then
            For i = 0 To Me.StreamPropertyInfos.Count - 1
                Dim PI As PropertyInfo = Me.StreamPropertyInfos(i)
                If PI.m_ContentType = PropertyInfo.ContentType.ctPictureName Then
                    For index As Integer = 0 To m_CachedProperties.GetUpperBound(0)
                        If String.Compare(m_CachedProperties(index).Name, PI.m_Field & "_" & PI.m_Name, True) = 0 Then
                            ReDim Vals(0)
                            Vals(0) = index
                            m_CachedFormatCodes.Item("PictureName") = Vals
                            bFound = True
                            Exit For
                        End If
                    Next
                End If
                If bFound Then Exit For
            Next
        End If
    End Sub

    ''' <summary>
    ''' When Portal.User(0) and Portal.RealUser(0) differ, the text comes from the portal cache for
    ''' Portal.User(0) instead of this object's formatting.
    ''' </summary>
    Friend Function TranslateCache(ByRef CI As Cache.CacheItem, ByVal Format As String, Optional translateCaptionKeys As Boolean = True) As String
        If Portal.User(0) <> Portal.RealUser(0) Then
            Return Portal.Cache.GetItemText(Portal.User(0), CI.ID, Format)
        Else
            Return TranslateCacheInternal(CI, Format, translateCaptionKeys)
        End If
    End Function


    ''' <summary>
    ''' A Nothing format is treated as "", which compiles to an empty token array and therefore
    ''' renders as "".
    ''' </summary>
    Friend Function TranslateCacheInternal(ByRef CI As Cache.CacheItem, ByVal Format As String, translateCaptionKeys As Boolean) As String
        If Format Is Nothing Then Format = ""
        Dim Vals As Object() = Nothing
        ' Formats not seen before are compiled once and stored, so later calls with the same text,
        ' in any case, reuse the tokens.
        If m_CachedFormatCodes.TryGetValue(Format, Vals) = False Then
            Vals = PreCompileFormat(Format)
            m_CachedFormatCodes.Item(Format) = Vals
        End If
        Return TranslateCache(CI, Vals, translateCaptionKeys)
    End Function

    ''' <summary>
    ''' Same lookup as TranslateCacheInternal, but rendering captions in the given language instead
    ''' of the current one.
    ''' </summary>
    Friend Function TranslateCacheByLanguageInternal(ByRef CI As Cache.CacheItem, ByVal Format As String, translateCaptionKeys As Boolean, LanguageCode As String) As String
        If Format Is Nothing Then Format = ""
        Dim Vals As Object() = Nothing
        If m_CachedFormatCodes.TryGetValue(Format, Vals) = False Then
            Vals = PreCompileFormat(Format)
            m_CachedFormatCodes.Item(Format) = Vals
        End If
        Return TranslateCacheByLanguage(CI, Vals, translateCaptionKeys, LanguageCode)
    End Function

    ''' <summary>
    ''' Returns the name of the cached column chosen as picture name by PreCompileFormats; with no
    ''' such column the function ends without an assignment and returns Nothing.
    ''' </summary>
    Public Function CacheDefaultFormatPictureName() As String
        If m_CachedFormatCodes.ContainsKey("PictureName") = True Then
            Dim Vals As Object() = m_CachedFormatCodes.Item("PictureName")
            If Vals.Length = 1 Then
                Return m_CachedProperties(CType(Vals(0), Integer)).Name
            End If
        End If
    End Function

    ''' <summary>
    ''' An empty key gives "", and a key without a translation is returned unchanged so the display
    ''' never goes blank just because a caption is missing.
    ''' </summary>
    Private Function GetCaptionKey(ByVal Key As String, ByVal SolutionGUID As String) As String
        Dim s As String = ""
        If Key <> "" Then
            s = Portal.m_TranslationCache.GetFieldCurrentCaption(Key, SolutionGUID)
            If s = "" OrElse s = TranslationCache.NO_TRANSLATION_FOUND Then s = Key
        End If
        Return s
    End Function

    ''' <summary>
    ''' Language-specific variant of GetCaptionKey with the same empty and fallback rules.
    ''' </summary>
    Private Function GetCaptionKeyByLanguage(ByVal Key As String, ByVal SolutionGUID As String, LanguageCode As String) As String
        Dim s As String = ""
        If Key <> "" Then
            s = Portal.m_TranslationCache.GetFieldCaption(Key, LanguageCode, SolutionGUID)
            If s = "" OrElse s = TranslationCache.NO_TRANSLATION_FOUND Then s = Key
        End If
        Return s
    End Function

    ''' <summary>
    ''' Renders one cache row through compiled tokens, dropping separators that would surround empty
    ''' values.
    ''' </summary>
    Friend Function TranslateCache(ByRef CI As Cache.CacheItem, ByVal Format() As Object, translateCaptionKeys As Boolean) As String
        Dim s As String = ""
        Dim i As Integer, bHasValue As Boolean = False, nLen As Integer = 0
        Dim bisEmpty As Boolean = False
        Dim startIndex As Integer = 0
        If Format.Length >= 3 Then
            If TypeOf Format(0) Is String Then
                ' A "ParentColumn=" header holds a column index and a separator: the parent item
                ' whose ID is in that column is rendered with the same tokens, so the text chains
                ' through every ancestor, each followed by the separator.
                If CStr(Format(0)) = "ParentColumn=" Then
                    Dim nCol As Integer = CInt(Format(1))
                    Dim sFormat As String = CStr(Format(2))
                    Dim pid As Long = CLng(CI.Values(nCol))
                    If pid <> 0 Then
                        Dim CI2 As Cache.CacheItem = Portal.Cache.GetCacheItem(pid)
                        If CI2.ID <> 0 Then
                            ' The recursion stops at an item whose parent column holds 0 or whose
                            ' parent is not in the cache.
                            s = TranslateCache(CI2, Format, translateCaptionKeys)
                            s &= sFormat
                        End If
                    End If
                    startIndex = 3
                End If
            End If
        End If
        ' Rendering starts after the three header entries when a parent header was present.
        For i = startIndex To Format.GetUpperBound(0)
            If TypeOf Format(i) Is Integer Then
                Dim nIndex As Integer = CInt(Format(i))
                Dim sres As String
                If nIndex >= 0 Then
                    sres = CI.Values(nIndex)
                ElseIf m_CachedSolutionGUIDIndex >= 0 AndAlso translateCaptionKeys Then
                    Dim SolutionGUID As String = CStr(CI.Values(m_CachedSolutionGUIDIndex))
                    sres = GetCaptionKey(CI.Values(-nIndex - 1), SolutionGUID)
                Else
                    sres = CI.Values(-nIndex - 1)
                End If
                ' nLen records the length right after the last non-empty value, so trailing
                ' separators can be cut if later values are empty.
                If sres <> "" Then
                    bHasValue = True
                    s &= sres
                    nLen = s.Length
                    bisEmpty = False
                Else
                    bisEmpty = True
                End If
            Else
                Dim sF As String = CStr(Format(i))
                ' Literal text is added only at index 0 or after some value appeared, so
                ' separators before the first value are dropped: values "" and "Berlin" with {0,
                ' ", ", 1} give "Berlin".
                If i = 0 OrElse bHasValue Then
                    ' A single space is skipped at the start, and ", " is never doubled; a
                    ' trailing space before it is trimmed first.
                    If sF = " " Then
                        If s <> "" Then s &= sF
                    ElseIf sF = ", " Then
                        If s.EndsWith(", ") = False Then
                            If s.EndsWith(" ") Then
                                s = Trim(s) & sF
                            Else
                                s &= sF
                            End If
                        End If
                    Else
                        s &= sF
                    End If
                End If
            End If
        Next
        ' Example: {0, ", ", 1} with values "Smith" and "" builds "Smith, ", then cuts back to
        ' nLen 5, giving "Smith".
        If bisEmpty Then
            s = s.Substring(0, nLen)
        End If
        Return s
    End Function

    ''' <summary>
    ''' Same algorithm as TranslateCache, with caption keys looked up for LanguageCode instead of
    ''' the current language.
    ''' </summary>
    Friend Function TranslateCacheByLanguage(ByRef CI As Cache.CacheItem, ByVal Format() As Object, translateCaptionKeys As Boolean, LanguageCode As String) As String
        Dim s As String = ""
        Dim i As Integer, bHasValue As Boolean = False, nLen As Integer = 0
        Dim bisEmpty As Boolean = False
        Dim startIndex As Integer = 0
        If Format.Length >= 3 Then
            If TypeOf Format(0) Is String Then
                If CStr(Format(0)) = "ParentColumn=" Then
                    Dim nCol As Integer = CInt(Format(1))
                    Dim sFormat As String = CStr(Format(2))
                    Dim pid As Long = CLng(CI.Values(nCol))
                    If pid <> 0 Then
                        Dim CI2 As Cache.CacheItem = Portal.Cache.GetCacheItem(pid)
                        If CI2.ID <> 0 Then
                            s = TranslateCacheByLanguage(CI2, Format, translateCaptionKeys, LanguageCode)
                            s &= sFormat
                        End If
                    End If
                    startIndex = 3
                End If
            End If
        End If
        For i = startIndex To Format.GetUpperBound(0)
            If TypeOf Format(i) Is Integer Then
                Dim nIndex As Integer = CInt(Format(i))
                Dim sres As String
                If nIndex >= 0 Then
                    sres = CI.Values(nIndex)
                ElseIf m_CachedSolutionGUIDIndex >= 0 AndAlso translateCaptionKeys Then
                    Dim SolutionGUID As String = CStr(CI.Values(m_CachedSolutionGUIDIndex))
                    sres = GetCaptionKeyByLanguage(CI.Values(-nIndex - 1), SolutionGUID, LanguageCode)
                Else
                    sres = CI.Values(-nIndex - 1)
                End If
                If sres <> "" Then
                    bHasValue = True
                    s &= sres
                    nLen = s.Length
                    bisEmpty = False
                Else
                    bisEmpty = True
                End If
            Else
                Dim sF As String = CStr(Format(i))
                If i = 0 OrElse bHasValue Then
                    If sF = " " Then
                        If s <> "" Then s &= sF
                    ElseIf sF = ", " Then
                        If s.EndsWith(", ") = False Then
                            If s.EndsWith(" ") Then
                                s = Trim(s) & sF
                            Else
                                s &= sF
                            End If
                        End If
                    Else
                        s &= sF
                    End If
                End If
            End If
        Next
        If bisEmpty Then
            s = s.Substring(0, nLen)
        End If
        Return s
    End Function
#End Region

    ''' <summary>
    ''' Single place where m_BrowserClass is assigned, used by both loaders.
    ''' </summary>
    Private Sub SetBrowserClass(ByVal name As String)

        m_BrowserClass = name
    End Sub

    ''' <summary>
    ''' Loads the object from its configuration rows, with scalar settings in tb(0) row 0 and binary
    ''' sub-tables in tb(1) row 0. Optional columns are tested with Columns before reading, and most
    ''' settings fall back to a default when they cannot be converted.
    ''' </summary>
    Protected Overloads Overrides Sub ReadValues(ByVal tb() As Tools.Table)
        Dim i As Integer
        Dim propDefs As String
        ' These values are loaded lazily from the database; clearing them makes the next access
        ' reload data that matches the new configuration.
        m_ToolTipXML = Nothing
        m_FulltextKeywordTables = Nothing
        m_FulltextQueryTemplate = Nothing

        SetBrowserClass(CStr(tb(0).GetValue(0, "BrowserClass")))
        ' Formats pass through ReplaceCacheFormat so the older "[Name]" style and the "[{Name}]"
        ' style end up the same before compilation.
        m_CacheDefaultFormatShort = ReplaceCacheFormat(CStr(tb(0).GetValue(0, "CacheDefaultFormatShort")))
        m_CacheDefaultFormatMedium = ReplaceCacheFormat(CStr(tb(0).GetValue(0, "CacheDefaultFormatMedium")))
        m_CacheDefaultFormatLong = ReplaceCacheFormat(CStr(tb(0).GetValue(0, "CacheDefaultFormatLong")))
        If tb(0).Columns("CacheDefaultFormatDropDown") Then
            m_CacheDefaultFormatDropDown = ReplaceCacheFormat(CStr(tb(0).GetValue(0, "CacheDefaultFormatDropDown")))
        Else
            m_CacheDefaultFormatDropDown = ""
        End If

        ' The change flag is only raised, never cleared, so a reload with identical text keeps an
        ' earlier true.
        Dim sCachedProperties As String = CStr(tb(0).GetValue(0, "CachedProperties"))
        If m_CachedPropertiesString <> sCachedProperties Then
            m_CachedPropertiesChanged = True
        End If
        m_CachedPropertiesString = sCachedProperties
        Dim CacheFilter As String = CStr(tb(0).GetValue(0, "CacheFilter"))
        If m_CacheFilter <> CacheFilter Then
            m_CachedPropertiesChanged = True
        End If
        m_CacheFilter = CacheFilter
        Dim sa() As String

        ' The index is reset before parsing; if several names end with the solution suffix, the
        ' last one wins.
        m_CachedSolutionGUIDIndex = -1
        If m_CachedPropertiesString = "" Then
            ReDim m_CachedProperties(-1)
        Else
            sa = Split(m_CachedPropertiesString, ";")
            ReDim m_CachedProperties(sa.GetUpperBound(0))
            For i = 0 To sa.GetUpperBound(0)
                m_CachedProperties(i).Name = sa(i)
                ' Classification is by name suffix, case-insensitively: "...businesssolutionguid"
                ' or "...businesssolution_guid" marks the solution column and "...captionkey" a
                ' caption key column.
                If sa(i).EndsWith("businesssolutionguid", StringComparison.InvariantCultureIgnoreCase) OrElse sa(i).EndsWith("businesssolution_guid", StringComparison.InvariantCultureIgnoreCase) Then
                    m_CachedProperties(i).Type = CachedPropertyType.BusinessSolutionGUID
                    m_CachedSolutionGUIDIndex = i
                ElseIf sa(i).EndsWith("captionkey", StringComparison.InvariantCultureIgnoreCase) Then
                    m_CachedProperties(i).Type = CachedPropertyType.CaptionKey
                Else
                    m_CachedProperties(i).Type = CachedPropertyType.Normal
                End If
                m_CachedProperties(i).IsStreamProperty = sa(i).StartsWith("stream_", StringComparison.InvariantCultureIgnoreCase)
            Next
        End If

        m_Code = CStr(tb(0).GetValue(0, "Code"))
        m_ItemTables = CStr(tb(0).GetValue(0, "ItemTables"))
        If tb(0).Columns("CaptionKey") Then
            m_CaptionKey = CStr(tb(0).GetValue(0, "CaptionKey"))
        End If
        If tb(0).Columns("Picture") Then
            m_PictureID = CStr(tb(0).GetValue(0, "Picture"))
        End If
        Try
            ' Unconvertible values fall back to defaults: Pessimistic locking, no mutation
            ' tracking, no read tracking.
            m_LockMethod = CType(CByte(tb(0).GetValue(0, "LockMethod")), ItemLockMethod)
        Catch
            m_LockMethod = ItemLockMethod.Pessimistic
        End Try
        Try
            m_TrackMutationsType = CType(CByte(tb(0).GetValue(0, "TrackMutations")), BW2Global.TrackMutationType)
        Catch
            m_TrackMutationsType = BW2Global.TrackMutationType.None
        End Try
        Try
            m_TrackReads = CBool(CByte(tb(0).GetValue(0, "TrackReads")))
        Catch
            m_TrackReads = False
        End Try
        m_AllowServerEventsLockUnLock = False
        Try
            If tb(0).Columns("Allow_ServerEvents_LockUnlock") Then m_AllowServerEventsLockUnLock = CBool(tb(0).GetValue(0, "Allow_ServerEvents_LockUnlock"))
        Catch
        End Try
        m_AllowServerEventsCreateUpdateDelete = False
        Try
            If tb(0).Columns("Allow_ServerEvents_CreateUpdateDelete") Then m_AllowServerEventsCreateUpdateDelete = CBool(tb(0).GetValue(0, "Allow_ServerEvents_CreateUpdateDelete"))
        Catch
        End Try
        ' Each optional flag is reset first and then overwritten only if its column exists and
        ' converts.
        m_IsCustomizable = True
        Try
            If tb(0).Columns("IsCustomizable") Then m_IsCustomizable = CBool(tb(0).GetValue(0, "IsCustomizable"))
        Catch
        End Try

        m_ExportDataStyle = ExportDataStyle.None
        Try
            If tb(0).Columns("ExportDataStyle") Then m_ExportDataStyle = CType(CInt(tb(0).GetValue(0, "ExportDataStyle")), ExportDataStyle)
        Catch
        End Try

        Try
            For i = 0 To 9
                ' Column names are built with two digits, Tag01 to Tag10, and a missing column
                ' leaves the earlier tag value in place.
                If tb(0).Columns("Tag" & Format(i + 1, "00")) Then
                    m_tags(i) = CStr(tb(0).GetValue(0, "Tag" & Format(i + 1, "00")))
                End If
            Next
        Catch
        End Try

        m_ExportSQLWhere = ""
        Try
            If tb(0).Columns("ExportSQLWhere") Then m_ExportSQLWhere = CStr(tb(0).GetValue(0, "ExportSQLWhere"))
        Catch
        End Try
        m_PortalStorageGroupGUID = ""
        Try
            m_Type = CType(CByte(tb(0).GetValue(0, "Type")), ObjectType)
        Catch
            m_Type = ObjectType.Overview
        End Try
        Try
            m_SecurityGroupGUID = CStr(tb(0).GetValue(0, "SecurityGroupGUID"))
        Catch
            m_SecurityGroupGUID = ""
        End Try

        If tb(0).Columns("PropertyDefinitionSources") Then
            propDefs = CStr(tb(0).GetValue(0, "PropertyDefinitionSources"))
            If propDefs.Trim <> "" Then
                ' Each entry must hold at least three comma-separated parts, otherwise indexing
                ' udefarray throws; this loop is not inside a Try.
                Dim udef() As String = Split(propDefs, ";"), udefarray() As String
                ReDim m_UserStreamProps(udef.GetUpperBound(0))
                For i = 0 To udef.GetUpperBound(0)
                    udefarray = Split(udef(i), ",")
                    m_UserStreamProps(i).DefSourceField = udefarray(0).Trim
                    m_UserStreamProps(i).ParentDefinitionField = udefarray(1).Trim
                    m_UserStreamProps(i).ValueField = udefarray(2).Trim
                Next
            End If
        Else
            ReDim m_UserStreamProps(-1)
        End If
        Dim by() As Byte
        Try
            by = CType(tb(1).GetValue(0, "TableContentGroups"), Byte())
        Catch
            by = Nothing
        End Try

        ' The content groups blob is a serialized Table whose CG_GUID column lists the group
        ' GUIDs; a missing or empty blob leaves no groups.
        If by IsNot Nothing AndAlso by.Length > 0 Then
            Dim t As New Table
            t.SetBytes(by)
            ReDim m_Groups(t.RowCount - 1)
            For i = 0 To t.RowCount - 1
                m_Groups(i) = CStr(t.GetValue(i, "CG_GUID"))
            Next
        Else
            ReDim m_Groups(-1)
        End If

        Try
            by = CType(tb(1).GetValue(0, "Layout"), Byte())
        Catch
            by = Nothing
        End Try
        ' The layout blobs are handed to SaveAdditionalFile even when Nothing, so LoadLayout and
        ' LoadBrowseLayout reflect this load.
        SaveAdditionalFile("layout", "BW2Layout", by)

        Try
            by = CType(tb(1).GetValue(0, "BrowseLayout"), Byte())
        Catch
            by = Nothing
        End Try
        SaveAdditionalFile("browse", "BW2Layout", by)

        Try
            by = CType(tb(1).GetValue(0, "TableActions"), Byte())
        Catch
            by = Nothing
        End Try
        ' Action definitions are read without a Try, so a malformed blob propagates out of
        ' ReadValues.
        m_ActionInfos.ReadFromBytes(by)

        Try
            by = CType(tb(1).GetValue(0, "TableProperties"), Byte())
            ' A broken property blob is logged and replaced by an empty list, so the object still
            ' loads.
            m_PropertyInfos.ReadFromBytes(by)
        Catch ex As Exception
            m_PropertyInfos = New PropertyInfos
            Portal.Trace.Log("Invalid BO: '" & m_Code & "' - " & ex.Message, Me)
            by = Nothing
        End Try
        ' Validate checks only m_PropertyInfos, so it runs right after that list is loaded.
        Validate()

        Try
            by = CType(tb(1).GetValue(0, "TableStreamProperties"), Byte())
            m_StreamPropertyInfos.ReadFromBytes(by)
        Catch ex As Exception
            m_StreamPropertyInfos = New PropertyInfos
            Portal.Trace.Log("Invalid BO: '" & m_Code & "' - " & ex.Message, Me)
            by = Nothing
        End Try
        by = Nothing
        Try
            ' The calculated properties column is optional; without it ReadFromBytes receives
            ' Nothing.
            If tb(1).Columns("TableCalculatedProperties") Then by = CType(tb(1).GetValue(0, "TableCalculatedProperties"), Byte())
            m_CalculatedPropertyInfos.ReadFromBytes(by)
        Catch ex As Exception
            m_CalculatedPropertyInfos = New PropertyInfos
            Portal.Trace.Log("Invalid BO: '" & m_Code & "' - " & ex.Message, Me)
        End Try
        ' Data types of cached columns come from fixed item_ columns first, then from regular and
        ' stream properties, and default to tString.
        For i = 0 To m_CachedProperties.GetUpperBound(0)
            If m_CachedProperties(i).Name.StartsWith("item_", StringComparison.InvariantCultureIgnoreCase) Then
                Select Case m_CachedProperties(i).Name.ToLower(CultureInfo.InvariantCulture)
                    Case "item_guid"
                        m_CachedProperties(i).DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tGUID
                    Case "item_version"
                        m_CachedProperties(i).DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tInteger
                    Case "item_creationdate"
                        m_CachedProperties(i).DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tDate
                    Case "item_creation_session_id", "item_mutation_session_id"
                        m_CachedProperties(i).DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tID
                    Case "item_mutationdate"
                        m_CachedProperties(i).DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tDate
                End Select
            ElseIf m_PropertyInfos.KeyExists(m_CachedProperties(i).Name) Then
                m_CachedProperties(i).DataType = m_PropertyInfos.Item(m_CachedProperties(i).Name).m_DataType
            ElseIf m_StreamPropertyInfos.KeyExists(m_CachedProperties(i).Name) Then
                m_CachedProperties(i).DataType = m_StreamPropertyInfos.Item(m_CachedProperties(i).Name).m_DataType
            ElseIf m_CachedProperties(i).Name.EndsWith("[{currentlanguage}]", StringComparison.InvariantCultureIgnoreCase) Then
                m_CachedProperties(i).DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tString
            Else
                m_CachedProperties(i).DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tString
            End If
        Next
        ' Compiling last is required because the picture-name lookup needs the cached columns and
        ' both property lists filled above.
        PreCompileFormats()
    End Sub

    ''' <summary>
    ''' Marks the object invalid if a property without a field is not known to the configuration.
    ''' The first miss refills the configuration once and retries the same property, unless
    ''' WithoutDBInfo is set; after that, a miss logs, sets m_Invalid and returns at once.
    ''' </summary>
    Friend Sub Validate(Optional ByVal WithoutDBInfo As Boolean = False)
        Dim bWasInvalid As Boolean = m_Invalid
        Dim bIsSystemDeveloper As Boolean

        m_Invalid = False
        ' Only users in this fixed role get history entries for invalid objects; any existing
        ' entry for this GUID is removed first.
        bIsSystemDeveloper = Portal.User.IsInRole("e9454279-6ebb-4c73-86db-0e23515a124c")
        If bIsSystemDeveloper Then
            Try
                If Portal.Application.StartItem.Host IsNot Nothing Then
                    Portal.Application.StartItem.Host.RemoveHistoryEntry(GUID)
                End If
            Catch
            End Try
        End If
        Dim bRefill As Boolean = True
        For i As Integer = 0 To m_PropertyInfos.Count - 1
            Dim PI As PropertyInfo = m_PropertyInfos(i)
            Do
                If PI.m_Field <> "" Then Exit Do
                ' Properties bound to a field are accepted without checking the configuration.
                If Portal.ConfigurationInfo(PI.m_Table, PI.m_Name) Then Exit Do
                If bRefill AndAlso Not WithoutDBInfo Then
                    Portal.ConfigurationInfo.Fill()
                    bRefill = False
                    ' Continue Do repeats the checks for the same property against the refilled
                    ' configuration; bRefill keeps this to one refill per call.
                    Continue Do
                End If
                Portal.Trace.Log("Invalid BusinessObject: " & CurrentCaption & " guid=" & GUID & " Property not found: " & PI.m_Table & "." & PI.m_Name, Me)
                m_Invalid = True
                If bIsSystemDeveloper Then
                    Try
                        If Portal.Application.StartItem.Host IsNot Nothing Then
                            Portal.Application.StartItem.Host.AddHistoryEntry(GUID, "Invalid BusinessObject " & CurrentCaption, "msgbox1", ID, "", False, 0, 0)
                        End If
                    Catch
                    End Try
                End If
                ' Returning here skips the "now valid" log and the final history cleanup, so the
                ' entry just added stays.
                Exit Sub
            Loop
        Next
        If bWasInvalid AndAlso m_Invalid = False Then
            Portal.Trace.Log("BusinessObject now valid: " & CurrentCaption & " guid=" & GUID, Me)
        End If
        ' The history entry is removed again only when the start item is visible.
        If bIsSystemDeveloper Then
            Try
                If Portal.Application.StartItem.Visible Then
                    If Portal.Application.StartItem.Host IsNot Nothing Then
                        Portal.Application.StartItem.Host.RemoveHistoryEntry(GUID)
                    End If
                End If
            Catch
            End Try
        End If

    End Sub


    ''' <summary>
    ''' Removes the history entry Validate may have added for this object, again only for users in
    ''' the fixed role.
    ''' </summary>
    Friend Sub OnRemove()
        If Portal.User.IsInRole("e9454279-6ebb-4c73-86db-0e23515a124c") Then
            Try
                If Portal.Application.StartItem.Host IsNot Nothing Then
                    Portal.Application.StartItem.Host.RemoveHistoryEntry(GUID)
                End If
            Catch
            End Try
        End If

    End Sub


    ''' <summary>
    ''' Converts a format from bracket style to placeholder style: "[Name], [City]" becomes
    ''' "[{Name}], [{City}]". Text that already uses "[{" is returned unchanged unless it contains
    ''' "currentlanguage}]]".
    ''' </summary>
    Private Function ReplaceCacheFormat(ByVal s As String) As String
        If s = "" Then Return ""
        If InStr(s, "[{") > 0 AndAlso InStr(s.ToLower(CultureInfo.InvariantCulture), "currentlanguage}]]") <= 0 Then Return s
        ' Example of the mixed case: "[Caption[{CurrentLanguage}]]" becomes
        ' "[{Caption[{{CurrentLanguage}}]}]" after the two replacements, and the third replacement
        ' repairs the doubled braces to "[{Caption[{CurrentLanguage}]}]"; that repair matches case
        ' exactly.
        s = Replace(s, "[", "[{")
        s = Replace(s, "]", "}]")
        s = Replace(s, "[{{CurrentLanguage}}]", "[{CurrentLanguage}]")
        Return s
    End Function

    ''' <summary>
    ''' Writes the state in a fixed order that OnReadFromStream must read back field by field; any
    ''' change here needs the same change there. Nothing strings are written as "".
    ''' </summary>
    Protected Overrides Sub OnWriteToStream(ByVal bw As System.IO.BinaryWriter)
        Dim i As Integer
        If m_BrowserClass Is Nothing Then bw.Write("") Else bw.Write(m_BrowserClass)
        ' Only name, type and data type are stored per cached column; IsStreamProperty and the
        ' semicolon list are rebuilt when reading.
        bw.Write(m_CachedProperties.Length)
        For i = 0 To m_CachedProperties.GetUpperBound(0)
            If m_CachedProperties(i).Name Is Nothing Then bw.Write("") Else bw.Write(m_CachedProperties(i).Name)
            bw.Write(CByte(m_CachedProperties(i).Type))
            bw.Write(CByte(m_CachedProperties(i).DataType))
        Next
        bw.Write(m_CachedSolutionGUIDIndex)
        If m_CacheDefaultFormatShort Is Nothing Then bw.Write("") Else bw.Write(m_CacheDefaultFormatShort)
        If m_CacheDefaultFormatMedium Is Nothing Then bw.Write("") Else bw.Write(m_CacheDefaultFormatMedium)
        If m_CacheDefaultFormatLong Is Nothing Then bw.Write("") Else bw.Write(m_CacheDefaultFormatLong)
        If m_Code Is Nothing Then bw.Write("") Else bw.Write(m_Code)
        If m_ItemTables Is Nothing Then bw.Write("") Else bw.Write(m_ItemTables)
        If m_CaptionKey Is Nothing Then bw.Write("") Else bw.Write(m_CaptionKey)
        If m_PictureID Is Nothing Then bw.Write("") Else bw.Write(m_PictureID)
        bw.Write(CByte(m_LockMethod))
        bw.Write(CByte(m_TrackMutationsType))
        bw.Write(CByte(m_Type))
        If m_PortalStorageGroupGUID Is Nothing Then bw.Write("") Else bw.Write(m_PortalStorageGroupGUID)
        If m_SecurityGroupGUID Is Nothing Then bw.Write("") Else bw.Write(m_SecurityGroupGUID)
        bw.Write(m_Groups.Length)
        For i = 0 To m_Groups.GetUpperBound(0)
            If m_Groups(i) Is Nothing Then bw.Write("") Else bw.Write(m_Groups(i))
        Next
        bw.Write(m_UserStreamProps.Length)
        For i = 0 To m_UserStreamProps.GetUpperBound(0)
            If m_UserStreamProps(i).DefSourceField Is Nothing Then bw.Write("") Else bw.Write(m_UserStreamProps(i).DefSourceField)
            If m_UserStreamProps(i).ParentDefinitionField Is Nothing Then bw.Write("") Else bw.Write(m_UserStreamProps(i).ParentDefinitionField)
            If m_UserStreamProps(i).ValueField Is Nothing Then bw.Write("") Else bw.Write(m_UserStreamProps(i).ValueField)
        Next
        m_ActionInfos.WriteToStream(bw)
        ' A zero Int32 sits between actions and properties; the reader consumes and ignores it, so
        ' it must stay for the layout to line up.
        bw.Write(0)
        m_PropertyInfos.WriteToStream(bw)

        m_StreamPropertyInfos.WriteToStream(bw)
        m_CalculatedPropertyInfos.WriteToStream(bw)
        bw.Write(m_AllowServerEventsLockUnLock)
        bw.Write(m_AllowServerEventsCreateUpdateDelete)
        bw.Write(CByte(m_TrackReads))
        bw.Write(If(m_CacheFilter, ""))
        bw.Write(m_IsCustomizable)

        bw.Write(CByte(m_ExportDataStyle))
        bw.Write(If(m_ExportSQLWhere, ""))
        ' The drop-down format is written near the end rather than with the other formats, and is
        ' read back at the same position.
        bw.Write(If(m_CacheDefaultFormatDropDown, ""))
        For i = 0 To 9
            bw.Write(If(m_tags(i), ""))
        Next
    End Sub

    ''' <summary>
    ''' Restores the state written by OnWriteToStream in exactly the same order, then compiles the
    ''' formats. The lazily loaded SQL values are not part of the stream.
    ''' </summary>
    Protected Overrides Sub OnReadFromStream(ByVal br As System.IO.BinaryReader)
        Dim c As Integer, i As Integer
        SetBrowserClass(br.ReadString)
        c = br.ReadInt32
        ReDim m_CachedProperties(c - 1)
        ' The semicolon list is rebuilt from the names so IsPropertyCached and CachedProperties
        ' work without the database row.
        m_CachedPropertiesString = ""
        For i = 0 To c - 1
            m_CachedProperties(i).Name = br.ReadString
            m_CachedProperties(i).IsStreamProperty = m_CachedProperties(i).Name.StartsWith("stream_", StringComparison.InvariantCultureIgnoreCase)
            m_CachedProperties(i).Type = CType(br.ReadByte, CachedPropertyType)
            m_CachedProperties(i).DataType = CType(br.ReadByte, BusinessProperty.BusinessPropertyDataTypeEnum)
            If i = 0 Then
                m_CachedPropertiesString = m_CachedProperties(i).Name
            Else
                m_CachedPropertiesString &= ";" & m_CachedProperties(i).Name
            End If
        Next
        m_CachedSolutionGUIDIndex = br.ReadInt32
        m_CacheDefaultFormatShort = br.ReadString
        m_CacheDefaultFormatMedium = br.ReadString
        m_CacheDefaultFormatLong = br.ReadString
        m_Code = br.ReadString
        m_ItemTables = br.ReadString
        m_CaptionKey = br.ReadString
        m_PictureID = br.ReadString
        m_LockMethod = CType(br.ReadByte, ItemLockMethod)
        m_TrackMutationsType = CType(br.ReadByte, BW2Global.TrackMutationType)
        m_Type = CType(br.ReadByte, ObjectType)
        m_PortalStorageGroupGUID = br.ReadString
        m_SecurityGroupGUID = br.ReadString
        c = br.ReadInt32
        ReDim m_Groups(c - 1)
        For i = 0 To c - 1
            m_Groups(i) = br.ReadString
        Next
        c = br.ReadInt32
        ReDim m_UserStreamProps(c - 1)
        For i = 0 To c - 1
            m_UserStreamProps(i).DefSourceField = br.ReadString
            m_UserStreamProps(i).ParentDefinitionField = br.ReadString
            m_UserStreamProps(i).ValueField = br.ReadString
        Next
        m_ActionInfos.ReadFromStream(br)
        ' Reads the placeholder Int32 written between actions and properties.
        c = br.ReadInt32
        m_PropertyInfos.ReadFromStream(br)
        m_StreamPropertyInfos.ReadFromStream(br)
        m_CalculatedPropertyInfos.ReadFromStream(br)
        m_AllowServerEventsLockUnLock = br.ReadBoolean
        m_AllowServerEventsCreateUpdateDelete = br.ReadBoolean
        m_TrackReads = br.ReadByte <> 0
        m_CacheFilter = br.ReadString
        m_IsCustomizable = br.ReadBoolean

        m_ExportDataStyle = CType(br.ReadByte, ExportDataStyle)
        m_ExportSQLWhere = br.ReadString
        m_CacheDefaultFormatDropDown = br.ReadString
        For i = 0 To 9
            m_tags(i) = br.ReadString
        Next
        ' Compiling after all fields are read matches the order ReadValues uses.
        PreCompileFormats()
    End Sub


    ''' <summary>
    ''' Offers insertion snippets to the IntelliSense collector: first this object's table
    ''' properties, then the SQL replacements known for it, sorted by display key.
    ''' </summary>
    Public Overridable Sub OnCollectIntelliSenseItems(ByVal ispc As Forms.IntelliSensePropertyCollector) Implements Forms.IntelliSensePropertyProvider.OnCollectIntelliSenseItems
        Dim pis As PropertyInfos = m_PropertyInfos
        Dim nProps As Integer
        For i As Integer = 0 To pis.Count - 1
            ' Item_ properties and properties without a table are left out; counting first means
            ' the group header is added only when at least one property qualifies.
            If pis(i).m_Name.StartsWith("item_", StringComparison.InvariantCultureIgnoreCase) = False AndAlso pis(i).Table <> "" Then
                nProps += 1
            End If
        Next
        If nProps > 0 Then
            ispc.AddGroup("BusinessObject Data", GUID, "")

            For i As Integer = 0 To pis.Count - 1
                If pis(i).m_Name.StartsWith("item_", StringComparison.InvariantCultureIgnoreCase) = False AndAlso pis(i).Table <> "" Then

                    ispc.Add(pis(i).m_Table & "." & pis(i).m_Name, "", "[{" & ispc.Prefix & pis(i).m_Name & "}]", GUID)
                End If
            Next
        End If
        ' Replacement keys are first mapped to display keys for this object's solution; the value
        ' inserted is always the original key in placeholder form.
        Dim items As IDictionary = Portal.TextElements.GetSortedSQLReplacements(Me)
        If items.Count > 0 Then
            Dim list As New SortedList(Collections.CaseInsensitiveComparer.DefaultInvariant)
            For Each de As DictionaryEntry In items
                Dim key As String = Portal.TextElements.GetKey(CStr(de.Key), BusinessSolutionGUID)
                If key.StartsWith("SQLTemplate.") Then
                    Dim solutionGuid As String = Portal.TextElements.GetSolutionGuid(key)
                    If solutionGuid <> "" Then
                        Dim itemID As Long = Portal.GetItemIDbyGUID(solutionGuid)
                        If itemID <> 0 Then
                            ' For a template tied to a solution, the solution's medium cache text
                            ' is put into the display key: "SQLTemplate.X" becomes
                            ' "SQLTemplate.<solution text>.X"; both prefixes have the same length,
                            ' so Substring removes exactly the prefix.
                            key = "SQLTemplate." & Portal.Cache.GetItemTextMedium(itemID) & "." & key.Substring("SqlTemplate.".Length)
                        End If
                    End If
                End If
                ' Empty display keys are skipped, and duplicate display keys keep the last
                ' original key.
                If key <> "" Then list(key) = CStr(de.Key)
            Next
            For Each de As DictionaryEntry In list
                ispc.Add(CStr(de.Key), "", "[{" & CStr(de.Value) & "}]", "")
            Next
        End If
    End Sub

    ''' <summary>
    ''' Compares translated captions with the current culture; obj must be a non-null
    ''' BusinessObjectInfo or the cast or member access throws.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Return CurrentCaption.CompareTo(CType(obj, BusinessObjectInfo).CurrentCaption)
    End Function

#Region "Actions"

    Public Sub DeleteItem(ByVal ItemID As Long, ByVal DeleteInfo As DeleteInfo)
        ' The object type's OnDeleteItem is called via reflection only when a browser class is
        ' configured; item extenders get OnDeleteItem in either case.
        If m_BrowserClass <> "" Then
            Dim args() As Object = {ItemID, Me, DeleteInfo}
            Dim m As New ReflectionInfo(Portal.Application.BusinessItems.GetObjectType(ID), Portal, "OnDeleteItem", args)
            m.CallRecursive()
        End If
        BusinessObjects.BusinessItem.InvokeItemExtenderSharedMethod(Me, "OnDeleteItem", New Object() {ItemID, Me, DeleteInfo})
    End Sub

#End Region

    Public Function GetBrowseSQLStatement(ByVal ObjectGUID As String, ByVal Format As String, ByVal SQLWhere As String) As String

    End Function

    ''' <summary>
    ''' Removes both layout files and the current user's settings for this GUID before the base
    ''' deletion runs.
    ''' </summary>
    Protected Overrides Sub OnDelete()
        RemoveAdditionalFile("layout", "BW2Layout")
        RemoveAdditionalFile("browse", "BW2Layout")
        Portal.User.GetSetting(GUID).RemoveSettings()
        MyBase.OnDelete()
    End Sub

    ''' <summary>
    ''' Joins every table in the semicolon list to tbw2Items on each table's ID column: "tbA;tbB"
    ''' gives "tbw2Items INNER JOIN tbA ON Item_ID=&lt;ID column of tbA&gt; INNER JOIN tbB ON
    ''' Item_ID=&lt;ID column of tbB&gt;". Empty Tables gives "tbw2Items".
    ''' </summary>
    Public Function GetSQLTablesJoined() As String
        Dim s() As String, sa As String
        sa = "tbw2Items"
        If Tables <> "" Then
            s = Split(Tables, ";")
            For i As Integer = 0 To s.Length - 1
                sa &= " INNER JOIN " & s(i) & " ON Item_ID=" & Portal.ConfigurationInfo.GetTableInfo(s(i)).IDColumn
            Next
        End If
        Return sa
    End Function

    ''' <summary>
    ''' Comma-separated names of the properties returned by FindPropertiesWithRelations for the
    ''' given suffix; no match gives "".
    ''' </summary>
    Public Function GetSQLPropertiesWithRelations(Optional ByVal NameEndsWith As String = "") As String
        Dim PIs() As PropertyInfo = PropertyInfos.FindPropertiesWithRelations(NameEndsWith)
        Dim sa As String = ""
        For Each PI As PropertyInfo In PIs
            If sa <> "" Then sa &= ", "
            sa &= PI.Name
        Next
        Return sa
    End Function

    ''' <summary>
    ''' Item IDs of all content groups followed by this object's own ID in the last slot, so two
    ''' groups give three entries.
    ''' </summary>
    Public Function GetGroupIDs() As Long()
        Dim ids(m_Groups.GetUpperBound(0) + 1) As Long
        For i As Integer = 0 To m_Groups.GetUpperBound(0)
            ids(i) = Portal.GetItemIDbyGUID(m_Groups(i))
        Next
        ids(ids.Length - 1) = ID
        Return ids
    End Function

    ''' <summary>
    ''' Same IDs as GetGroupIDs as a comma list for an SQL IN clause, e.g. "12,15,7" with 7 being
    ''' this object's ID.
    ''' </summary>
    Public Function GetGroupIDsSQLConform() As String
        Dim s As String = ""
        For i As Integer = 0 To m_Groups.GetUpperBound(0)
            If s <> "" Then s &= ","
            s &= CStr(Portal.GetItemIDbyGUID(m_Groups(i)))
        Next
        If s <> "" Then s &= ","
        s &= CStr(ID)
        Return s
    End Function

    ''' <summary>
    ''' Rebuilds the item cache for every Databound object while updating the status bar; a failure
    ''' is logged per object and the loop continues.
    ''' </summary>
    Public Shared Sub CreateAllCacheEntries()
        Dim p As Portal = Portal.CurrentInstance
        Dim count As Integer = p.ConfigurationInfo.BusinessObjectInfos.Count
        Dim n As Integer = 0
        p.Application.StatusProgressVisible = True
        For Each BOI As BusinessObjectInfo In p.ConfigurationInfo.BusinessObjectInfos
            ' Integer division gives whole percentages; with no objects the loop body never runs,
            ' so count 0 is never divided by.
            p.Application.StatusProgressPercent = n * 100 \ count
            p.Application.StatusProgressText = BOI.CurrentCaption
            If BOI.Type = ObjectType.Databound Then
                Try
                    BOI.CreateCacheEntries()
                Catch ex As Exception
                    p.Trace.Log(ex, BOI.CurrentCaption, Nothing)
                End Try
            End If
            n += 1
        Next
        p.Application.StatusProgressVisible = False
    End Sub

    ''' <summary>
    ''' Rebuilds all tbw2ItemCache rows of this object in one script and transaction: delete every
    ''' row of its items, then insert one row per item and language.
    ''' </summary>
    Public Sub CreateCacheEntries()
        With Me
            ' Objects stored in tbw2streams are skipped, as are all non-Databound objects.
            If .Type <> ObjectType.Databound OrElse .Tables.IndexOf("tbw2streams", StringComparison.InvariantCultureIgnoreCase) >= 0 Then Return
            Using dbs As Database.DBScript = Portal.CreateDBScript()
                dbs.AddBeginTransaction()
                dbs.AddCommitAllTransactionsOnExecute()
                dbs.AutomaticCacheUpdate = False
                dbs.IgnoreResult = True
                ' The delete is queued even when the medium format is empty, so the cache for this
                ' object is then simply cleared.
                dbs.AddSQL("DELETE FROM tbw2ItemCache WHERE ItemCache_Item_ID IN (SELECT Item_ID FROM tbw2Items WHERE Item_BOID=" & CStr(.ID) & ")")

                If .CacheDefaultFormatMedium <> "" Then
                    Dim sa As New StringBuilder
                    Dim sPictureName As String = .CacheDefaultFormatPictureName
                    If sPictureName = "" Then sPictureName = "NULL"
                    Dim Languages As Integer(), i As Integer, s1 As String, notEmpty As String
                    ' A Static array shared by all calls; it is only read, never changed.
                    Static onlySystemLang() As Integer = {1}
                    ' Only formats that use "[{CurrentLanguage}]" need one row per caption
                    ' language; otherwise language 1 alone is filled.
                    If .CachedProperties.IndexOf("[{CurrentLanguage}]", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                        Languages = Portal.Translation.CaptionNumbers
                    Else
                        Languages = onlySystemLang
                    End If
                    For Each i In Languages
                        sa.Length = 0
                        ' sa collects the conditions GetFullTranslationFields adds for languages
                        ' other than 1; a format equal to the previous one reuses its expression
                        ' instead of adding its conditions a second time.
                        Dim sShort As String = GetFullTranslationFields(.CacheDefaultFormatShort, i, Languages, sa)
                        Dim sMedium As String = sShort
                        If .CacheDefaultFormatMedium <> .CacheDefaultFormatShort Then sMedium = GetFullTranslationFields(.CacheDefaultFormatMedium, i, Languages, sa)
                        Dim sLong As String = sMedium
                        If .CacheDefaultFormatLong <> .CacheDefaultFormatMedium Then sLong = GetFullTranslationFields(.CacheDefaultFormatLong, i, Languages, sa)
                        notEmpty = ""
                        s1 = "00"
                        ' Language 1 is stored as "00" with no extra condition, while language 3
                        ' is stored as "03" and only for items whose translated fields are not
                        ' empty.
                        If i <> 1 Then
                            If sa.Length > 0 Then
                                notEmpty = " AND " & sa.ToString
                            End If
                            s1 = Format(i, "00")
                        End If
                        ' The INSERT ... SELECT fills short, medium, long and picture columns with
                        ' the generated expressions for every item of this object in one statement
                        ' per language.
                        dbs.AddSQL("INSERT INTO tbw2ItemCache (ItemCache_Item_ID, ItemCache_Short, ItemCache_Medium, ItemCache_Long, ItemCache_PictureKey, ItemCache_LanguageCode) SELECT " & _
                                   "Item_ID, " & sShort & "," & sMedium & "," & sLong & "," & sPictureName & ",'" & s1 & "' FROM " & .GetSQLTablesJoined & " WHERE Item_BOID=" & CStr(.ID) & notEmpty)
                    Next
                    UpdateCacheParentPath(dbs, .CacheDefaultFormatShort, "Short", Me, Languages)
                    UpdateCacheParentPath(dbs, .CacheDefaultFormatMedium, "Medium", Me, Languages)
                    UpdateCacheParentPath(dbs, .CacheDefaultFormatLong, "Long", Me, Languages)
                End If
                dbs.Execute()
            End Using
        End With
    End Sub

    ''' <summary>
    ''' Queues the cache rows of one item on the caller's script without executing it. A numeric
    ''' ItemID counts as an existing item, whose rows are deleted first; a non-numeric one is
    ''' spliced into the SQL as given and treated as new.
    ''' </summary>
    Public Sub CreateCacheEntry(ByVal dbs As Database.DBScript, ByVal ItemID As String)
        With Me
            If .Type <> ObjectType.Databound OrElse .Tables.IndexOf("tbw2streams", StringComparison.InvariantCultureIgnoreCase) >= 0 Then Return
            Dim IsNew As Boolean = True
            If IsNumeric(ItemID) Then
                IsNew = False
            End If
            If .CacheDefaultFormatMedium <> "" Then
                If Not IsNew Then
                    dbs.AddSQL("DELETE FROM tbw2ItemCache WHERE ItemCache_Item_ID=" & ItemID)
                End If
                Dim sa As New StringBuilder
                Dim sPictureName As String = .CacheDefaultFormatPictureName
                If sPictureName = "" Then sPictureName = "NULL"
                Dim Languages As Integer(), i As Integer, s1 As String, notEmpty As String
                Static onlySystemLang() As Integer = {1}
                If .CachedProperties.IndexOf("[{CurrentLanguage}]", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    Languages = Portal.Translation.CaptionNumbers
                Else
                    Languages = onlySystemLang
                End If
                For Each i In Languages
                    sa.Length = 0
                    Dim sShort As String = GetFullTranslationFields(.CacheDefaultFormatShort, i, Languages, sa)
                    Dim sMedium As String = sShort
                    If .CacheDefaultFormatMedium <> .CacheDefaultFormatShort Then sMedium = GetFullTranslationFields(.CacheDefaultFormatMedium, i, Languages, sa)
                    Dim sLong As String = sMedium
                    If .CacheDefaultFormatLong <> .CacheDefaultFormatMedium Then sLong = GetFullTranslationFields(.CacheDefaultFormatLong, i, Languages, sa)
                    ' Every insert is limited to the one item by Item_ID, with the language
                    ' conditions added after it.
                    notEmpty = " AND Item_ID=" & ItemID
                    s1 = "00"
                    If i <> 1 Then
                        If sa.Length > 0 Then
                            notEmpty &= " AND " & sa.ToString
                        End If
                        s1 = Format(i, "00")
                    End If
                    dbs.AddSQL("INSERT INTO tbw2ItemCache (ItemCache_Item_ID, ItemCache_Short, ItemCache_Medium, ItemCache_Long, ItemCache_PictureKey, ItemCache_LanguageCode) SELECT " & _
                               "Item_ID, " & sShort & "," & sMedium & "," & sLong & "," & sPictureName & ",'" & s1 & "' FROM " & .GetSQLTablesJoined & " WHERE Item_BOID=" & CStr(.ID) & notEmpty)
                Next
                If Not IsNew Then
                    UpdateCacheParentPath(dbs, .CacheDefaultFormatShort, "Short", Me, Languages)
                    UpdateCacheParentPath(dbs, .CacheDefaultFormatMedium, "Medium", Me, Languages)
                    UpdateCacheParentPath(dbs, .CacheDefaultFormatLong, "Long", Me, Languages)
                End If
            End If
        End With
    End Sub


    Private Sub UpdateCacheParentPath(ByVal dbs As Database.DBScript, ByVal CacheFormat As String, ByVal formatName As String, ByVal boi As BusinessObjectInfo, ByVal langs As Integer(), Optional ByVal ItemID As String = "")
    End Sub


    ''' <summary>
    ''' Builds the SQL for one language-dependent column: prefix "Caption_" and language 3 give
    ''' "CONVERT(nvarchar(200),Caption_03)".
    ''' </summary>
    Private Function GetItemCacheLanguageReplacement(ByVal fieldPrefix As String, ByVal fieldSuffix As String, ByVal langCode As Integer, ByVal langs As Integer()) As String
        Dim sFull As String = "CONVERT(nvarchar(200)," & fieldPrefix & Format(langCode, "00") & fieldSuffix & ")"
        ' For language 1 the expression picks the first non-empty column in the order of langs:
        ' with langs {1,2} it is "CASE WHEN COALESCE(datalength(Caption_01),0)>0 THEN ... WHEN ...
        ' Caption_02 ... ELSE NULL END".
        If langCode = 1 Then
            Dim sb As New Text.StringBuilder()
            sb.Append("CASE")
            For Each i As Integer In langs
                Dim cc As String = Format(i, "00")
                sb.Append(" WHEN COALESCE(datalength(").Append(fieldPrefix).Append(cc).Append(fieldSuffix).Append("),0)>0 THEN ")
                sb.Append("CONVERT(nvarchar(200),").Append(fieldPrefix).Append(cc).Append(fieldSuffix).Append(")")
            Next
            sb.Append(" ELSE NULL END")
            Return sb.ToString()
        End If
        Return sFull
    End Function

    ''' <summary>
    ''' Translates a cache format into an SQL string expression for one language, and appends to
    ''' cond the not-empty checks the caller uses for languages other than 1. An empty format gives
    ''' "NULL".
    ''' </summary>
    Public Function GetFullTranslationFields(ByVal fields As String, ByVal langCode As Integer, ByVal langs As Integer(), ByVal cond As Text.StringBuilder) As String
        If fields <> "" Then
            ' The ParentColumn header is dropped up to its second placeholder, so only the item's
            ' own part becomes SQL; a header with no following placeholder gives "NULL".
            If fields.StartsWith("ParentColumn=[{", StringComparison.InvariantCultureIgnoreCase) Then
                Dim ix As Integer = fields.IndexOf("[{", "ParentColumn=[{".Length)
                If ix < 0 Then
                    Return "NULL"
                End If
                fields = fields.Substring(ix)
            End If
            ' Quotes are doubled because the literal text ends up inside SQL string literals.
            fields = Replace(fields, "'", "''")
            If fields.IndexOf("[{currentlanguage}]", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                ' Matches placeholders such as "[{Caption_[{CurrentLanguage}]}]": group 1 is the
                ' text before the language marker ("Caption_") and group 2 the text after it.
                For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(fields, "\[{(\S*?)\[{currentlanguage}](\S*)}]", Text.RegularExpressions.RegexOptions.IgnoreCase)
                    Dim sRepl As String = GetItemCacheLanguageReplacement(m.Groups(1).Value, m.Groups(2).Value, langCode, langs)
                    If langCode <> 1 Then
                        If cond.Length > 0 Then cond.Append(" AND ")
                        cond.Append("COALESCE(" & sRepl & ",'')<>''")
                    End If
                    ' The whole placeholder is replaced by the column expression wrapped as
                    ' "'+expr+'", so it sits between literal parts of the concatenation.
                    fields = Replace(fields, m.Captures(0).Value, "'+" & sRepl & "+'", , , CompareMethod.Text)
                Next
            End If
            ' Adjacent placeholders are joined directly, without an empty literal between them.
            fields = Replace(fields, "}][{", ")+CONVERT(nvarchar(200),")
            ' Example: "[{A}], [{B}]" becomes "''+CONVERT(nvarchar(200),A)+',
            ' '+CONVERT(nvarchar(200),B)+''", and the two lines after this one remove the empty
            ' literals at both ends.
            fields = "'" & Replace(Replace(fields, "[{", "'+CONVERT(nvarchar(200),"), "}]", ")+'") & "'"
            If fields.StartsWith("''+") Then fields = fields.Substring(3)
            If fields.EndsWith("+''") Then fields = fields.Substring(0, fields.Length - 3)
            fields = GetLeftTrimmedCacheExpression(fields)
            ' When the format uses ", " separators, two REPLACE calls collapse ", , " and " , "
            ' into ", ", so an empty value leaves no doubled comma.
            If fields.IndexOf("', '") >= 0 Then
                fields = "REPLACE(" & fields & ", ', , ', ', ')"
                fields = "REPLACE(" & fields & ", ' , ', ', ')"
            End If
            ' Any concatenation is wrapped once more in CONVERT(nvarchar(200), ...) so every cache
            ' column gets the same type.
            If fields.IndexOf("+") >= 0 Then
                fields = "CONVERT(nvarchar(200)," & fields & ")"
            End If
            Return fields
        End If
        Return "NULL"
    End Function

    ''' <summary>
    ''' Wraps each value that is followed by a literal starting with a space in LTRIM, so an empty
    ''' value does not leave a leading space.
    ''' </summary>
    Private Function GetLeftTrimmedCacheExpression(ByVal fields As String) As String
        Dim ix As Integer = 0
        Do
            ' ")+' '" is five characters, so ix moves to just after the quoted space before the
            ' preceding CONVERT is searched backwards.
            ix = fields.IndexOf(")+' '", ix)
            If ix < 0 Then Exit Do
            ix += 5
            ' Example: "CONVERT(nvarchar(200),A)+' '+CONVERT(nvarchar(200),B)" becomes
            ' "LTRIM(CONVERT(nvarchar(200),A)+' ')+CONVERT(nvarchar(200),B)".
            Dim fc As Integer = fields.LastIndexOf("CONVERT(", ix)
            If fc >= 0 Then
                fields = fields.Substring(0, fc) & "LTRIM(" & fields.Substring(fc, ix - fc) & ")" & fields.Substring(ix)
                ' The inserted "LTRIM(" and ")" add seven characters, so ix moves by seven to the
                ' same place in the longer text.
                ix += 7
            End If
        Loop While ix < fields.Length
        Return fields
    End Function


End Class

End Namespace
