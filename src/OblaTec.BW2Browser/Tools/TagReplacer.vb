Imports System.Text.RegularExpressions

Namespace Tools

'===========================================================================================================================================
'This class allows to effectively replace tags in text. During initialization, process finds tags and caches them in optimal way.
'So, when replacing is invoked - process is very fast one. Must be instantiated for the instance of the type and could be reused.
'Corressponding BusinessItem object is mandatory for that class as the root for tags' processing when properties are defined in a Tag (like: <Item.Caption>)
'Prefix - could be defined to distinct ours properties from anothers (suppose before some property will be used <PropertyList.Currency.MultiCurrency>, so, for that kind of
'net sum property prefix PropertyList will be used).
'If replacing tags invokes object model engine (function call, translation, open item) or user's input (attached document), process remembers that. So, there is a convenient way
'to understand if text finally has been changed or not - publishing in documents.
'It has a reference to the external storage for caching any openned item during replacing process. This could be useful in cases with the minimized set of items which have to be opened
'from the same object (user put a lot of tags with ItemID from the same object).
'Dispose must be called right after replacing is finished - to close items are opened and to delete temporary files are created. User is responsible for that.
'Ussage:
'Create an instance.
'Add fields using AddField() method
'
'Public functionality:
'-an object should be instantiated, passing main BusinessItem as the parameters. Dispose method should be invoked when the object is not needed anymore.
'-if some tags contains item of another type (<Item.Caption> would be parsed as the request of Caption property from BusinessItem and as the revered request
'for the property Item of the base BusinessItem object. From outside, the code could add a tag (<mydoc.caption>) - such tag will be parsed as the request for the attachment
'mydoc and it's caption) - then they should be added using AddField method.
'-build text after replacement and use GetDocuments to build document itself.
'If that array is not empty - then process has replaced tags using a user information or simply some data were not existing.
'The process recommended is: after GetDocuments is invokied and list contains something, the converted text should be saved to the user, who determines if it is correct.
Public Class TagReplacer

    ''' <summary>
    ''' Resolves the item a tag reads PropertyName from. A BItem already set when the tag was added
    ''' wins. Otherwise a named item is taken from the opened items only if it has the property. If
    ''' the name is empty or was never opened, the base item is used when it has the property.
    ''' Nothing is returned when no candidate has the property. Because of this, OpenItem or
    ''' OpenItems must run before a tag naming an item is resolved.
    ''' </summary>
    Friend Function GetBusinessItem(ByVal TagInfo As TagInfo, ByVal PropertyName As String) As OblaTec.BW2Browser.BusinessObjects.BusinessItem
        Dim BItem As BusinessObjects.BusinessItem = TagInfo.BItem
        If (BItem Is Nothing) Then
            If (TagInfo.BItemName <> "") AndAlso m_Items.ContainsKey(TagInfo.BItemName) Then
                Dim Item As BusinessObjects.BusinessItem = CType(m_Items(TagInfo.BItemName), BusinessObjects.BusinessItem)
                If Item.Properties.Exists(PropertyName) Then
                    BItem = Item
                End If
            ElseIf m_BItem.Properties.Exists(PropertyName) Then
                BItem = m_BItem
            End If
        End If
        Return BItem
    End Function

#Region "Declaration"

    ''' <summary>
    ''' The values are the keys of the tags Hashtable built by AddFieldInner. Each key maps to an
    ''' ArrayList of TagInfo for that kind of tag.
    ''' </summary>
    Public Enum TagType As Integer
        [Property] = 0
        OpenItem = 1
        [Function] = 2
        Translation = 3
        CacheTranslation = 4
        Substring = 5
        InsertDocument = 6
        Picture = 7
        Format = 8
        Table = 9
        IfClause = 10
    End Enum

    ''' <summary>
    ''' Holds one parsed tag. TagName keeps the full text as added. TagRange carries the caller's
    ''' object untouched. BItem is left Nothing when the item must be found later by BItemName
    ''' through GetBusinessItem. AdditionalText is the text after a trailing '+'.
    ''' </summary>
    Public Structure TagInfo
        Dim TagName As String
        Dim TagRange As Object
        Dim BItem As BusinessObjects.BusinessItem
        Dim BItemName As String
        Dim PropertyName As String
        Dim AdditionalText As String
    End Structure

#End Region

#Region "Construction"

    ''' <summary>
    ''' Only the base item and the prefix are stored here. Tags are collected later through
    ''' AddField, and items are opened on demand into m_Items.
    ''' </summary>
    Public Sub New(ByVal BItem As BusinessObjects.BusinessItem, ByVal Prefix As String, Optional ByVal StartTag As String = "<", Optional ByVal EndTag As String = ">")
        m_BItem = BItem
        m_Prefix = Prefix
    End Sub

    ''' <summary>
    ''' Closes every item opened into m_Items, drops the tag and item tables, and deletes the
    ''' temporary attachment files. On Error Resume Next lets the remaining cleanup go on after a
    ''' failing Close. The instance must not be used afterwards, since m_Properties and m_Items are
    ''' Nothing.
    ''' </summary>
    Public Sub Dispose()
        On Error Resume Next
        m_Properties.Clear()
        m_Properties = Nothing
        If m_Items.Count > 0 Then
            Dim Enumerator As IEnumerator = m_Items.Keys.GetEnumerator
            While Enumerator.MoveNext
                CType(m_Items(Enumerator.Current), BusinessObjects.BusinessItem).Close()
            End While
            m_Items.Clear()
        End If
        m_Items = Nothing
        m_BItem = Nothing
        ResetDocuments()
    End Sub

    Public ReadOnly Property Prefix() As String
        Get
            Return m_Prefix
        End Get
    End Property

    Public ReadOnly Property BusinessItem() As BusinessObjects.BusinessItem
        Get
            Return m_BItem
        End Get
    End Property

    ''' <summary>
    ''' Returns the live tag table, keyed by TagType, with an ArrayList of TagInfo as each value. It
    ''' is not a copy.
    ''' </summary>
    Public ReadOnly Property Properties() As Hashtable
        Get
            Return m_Properties
        End Get
    End Property

    ''' <summary>
    ''' Reflects the most recent evaluation call. InvokeFunction, GetTranslation,
    ''' GetCacheTranslation and EvaluateIfClause set it unconditionally. GetDocuments,
    ''' GetFormattedText and GetPartOfText set it only when they produce a result.
    ''' </summary>
    Public ReadOnly Property ToApply() As Boolean
        Get
            Return m_ToApply
        End Get
    End Property

    ''' <summary>
    ''' The live name-to-item table filled by OpenItem and OpenItems. GetBusinessItem,
    ''' InvokeFunction and GetCacheTranslation read items from it, and Dispose closes them.
    ''' </summary>
    Public ReadOnly Property OpenedItems() As Hashtable
        Get
            Return m_Items
        End Get
    End Property

#End Region

#Region "Attributes"

    ''' <summary>
    ''' Deletes every temporary file written by RememberDocument and empties both lists. Any
    ''' exception during deletion is swallowed, and the lists are cleared regardless. GetDocuments
    ''' calls this first, so a list returned earlier is emptied by the next call.
    ''' </summary>
    Private Overloads Sub ResetDocuments()
        Try
            For I As Integer = 0 To m_DocumentsToDelete.Count - 1
                FileFunctions.DeleteFile(CStr(m_DocumentsToDelete.Item(I)))
            Next
        Catch
        End Try
        m_Documents.Clear()
        m_DocumentsToDelete.Clear()
    End Sub

#End Region

#Region "Methods"

    Public Overloads Sub AddField(ByVal FieldName As String, ByVal StartTag As String, ByVal EndTag As String, Optional ByVal Obj As Object = Nothing)
        ' Adds the tag to this instance's table. The base item and opened items are passed along
        ' so dotted and plain property tags can be bound to an item right away.
        AddField(m_Properties, m_BItem, m_Items, FieldName, Obj, StartTag, EndTag)
    End Sub

    ''' <summary>
    ''' A shared variant for a caller-owned table with no base item and no opened items. Plain
    ''' property tags therefore get no BItem, and dotted tags keep only the item name.
    ''' </summary>
    Friend Shared Overloads Sub AddField(ByVal Tags As Hashtable, ByVal FieldName As String, ByVal Obj As Object, ByVal StartTag As String, ByVal EndTag As String)
        AddField(Tags, Nothing, Nothing, FieldName, Obj, StartTag, EndTag)
    End Sub

    Private Overloads Shared Sub AddField(ByVal Tags As Hashtable, ByVal BItem As BusinessObjects.BusinessItem, ByVal Items As Hashtable, ByVal FieldName As String, ByVal Obj As Object, ByVal StartTag As String, ByVal EndTag As String)
        ' Tags without a colon are property tags. Any tag with a colon must contain one of the
        ' known keywords, otherwise it is dropped.
        If InStr(FieldName, ":") <= 0 Then
            AddFieldInner(Tags, BItem, Items, FieldName, TagType.Property, Obj, StartTag, EndTag)
        Else
            ' Each keyword is searched case-insensitively and includes its colon. So "Translate:"
            ' does not match inside "TranslateCache:", and the two stay distinct.
            Dim OIInd As Integer = InStr(FieldName, "OpenItem:", CompareMethod.Text)
            Dim TableInd As Integer = InStr(FieldName, "Table:", CompareMethod.Text)
            Dim TranslInd As Integer = InStr(FieldName, "Translate:", CompareMethod.Text)
            Dim TranslCacheInd As Integer = InStr(FieldName, "TranslateCache:", CompareMethod.Text)
            Dim FunInd As Integer = InStr(FieldName, "InvokeFunction:", CompareMethod.Text)
            Dim ImgInd As Integer = InStr(FieldName, "Picture:", CompareMethod.Text)
            Dim FmtInd As Integer = InStr(FieldName, "Format:", CompareMethod.Text)
            Dim SubInd As Integer = InStr(FieldName, "Substring:", CompareMethod.Text)
            Dim InsInd As Integer = InStr(FieldName, "InsertDocument:", CompareMethod.Text)
            Dim IfInd As Integer = InStr(FieldName, "If:", CompareMethod.Text)

            Dim Type As TagType = TagType.Property
            ' The keyword that appears earliest in the text decides the type. For example, "<If: x
            ' then InvokeFunction:...>" has "If:" at position 2, so it becomes IfClause even
            ' though another keyword follows it.
            Dim MinIndex As Integer = Integer.MaxValue
            If (OIInd <> 0) AndAlso (OIInd < MinIndex) Then
                Type = TagType.OpenItem
                MinIndex = OIInd
            End If
            If (TableInd <> 0) AndAlso (TableInd < MinIndex) Then
                Type = TagType.Table
                MinIndex = TableInd
            End If
            If (TranslInd <> 0) AndAlso (TranslInd < MinIndex) Then
                Type = TagType.Translation
                MinIndex = TranslInd
            End If
            If (TranslCacheInd <> 0) AndAlso (TranslCacheInd < MinIndex) Then
                Type = TagType.CacheTranslation
                MinIndex = TranslCacheInd
            End If
            If (FunInd <> 0) AndAlso (FunInd < MinIndex) Then
                Type = TagType.Function
                MinIndex = FunInd
            End If
            If (ImgInd <> 0) AndAlso (ImgInd < MinIndex) Then
                Type = TagType.Picture
                MinIndex = ImgInd
            End If
            If (FmtInd <> 0) AndAlso (FmtInd < MinIndex) Then
                Type = TagType.Format
                MinIndex = FmtInd
            End If
            If (SubInd <> 0) AndAlso (SubInd < MinIndex) Then
                Type = TagType.Substring
                MinIndex = SubInd
            End If
            If (InsInd <> 0) AndAlso (InsInd < MinIndex) Then
                Type = TagType.InsertDocument
                MinIndex = InsInd
            End If
            If (IfInd <> 0) AndAlso (IfInd < MinIndex) Then
                Type = TagType.IfClause
                MinIndex = IfInd
            End If
            ' When a colon is present but no keyword matched, Type is still Property and the tag
            ' is not recorded.
            If Type <> TagType.Property Then
                AddFieldInner(Tags, BItem, Items, FieldName, Type, Obj, StartTag, EndTag)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Parses one tag and appends a TagInfo to the ArrayList stored under Type, creating that list
    ''' on first use. Keyword tags (with a colon) are stored as is, with no item or property.
    ''' Property tags are split into item name and property and bound where possible.
    ''' </summary>
    Private Shared Sub AddFieldInner(ByVal Tags As Hashtable, ByVal BaseBItem As BusinessObjects.BusinessItem, ByVal Items As Hashtable, ByVal FieldName As String, ByVal Type As TagType, ByVal Obj As Object, ByVal StartTag As String, ByVal EndTag As String)
        If FieldName <> "" Then
            'Analyze the text
            Dim Replacement As String = FieldName
            Dim PropName As String = ""
            Dim BItem As BusinessObjects.BusinessItem = Nothing
            Dim BItemName As String = ""
            Dim AddText As String = ""

            ' Handles a suffix after the last '+'. Only when that tail holds exactly one match of
            ' EndTag, used as a regex pattern, does it become AdditionalText. For example,
            ' "<Item.Caption+ EUR>" gives AdditionalText " EUR" and Replacement "<Item.Caption".
            Dim Ind As Integer = Replacement.LastIndexOf("+")
            If Ind >= 0 Then
                If Text.RegularExpressions.Regex.Matches(Replacement.Substring(Ind), EndTag).Count = 1 Then
                    AddText = Replacement.Substring(Ind + 1)
                    AddText = Replace(AddText, EndTag, "")
                    Replacement = Replacement.Substring(0, Ind)
                End If
            End If
            ' The colon check runs on the original FieldName, so a keyword tag skips all dot and
            ' name parsing below.
            Dim AddProp As Boolean = InStr(FieldName, ":") > 0
            If Not AddProp Then
                ' The first dot separates the item name from the property. "<Item.Caption>" yields
                ' ItemName "Item" and ItemProp "Caption" after the start and end tags are
                ' stripped.
                Ind = Replacement.IndexOf(".")
                If Ind >= 0 Then
                    Dim ItemName As String = Replacement.Substring(0, Ind)
                    ItemName = Replace(ItemName, StartTag, "", , , CompareMethod.Text)
                    Dim ItemProp As String = Replacement.Substring(Ind + 1)
                    ItemProp = Replace(ItemProp, StartTag, "", , 1)
                    ' For a one-character end tag such as '>', reversing, replacing once and
                    ' reversing back removes only its last occurrence.
                    ItemProp = StrReverse(Replace(StrReverse(ItemProp), EndTag, "", , 1))
                    ItemProp = Trim(ItemProp)
                    ' If the item is already open, the tag is kept only when that item has the
                    ' property. An open item without it drops the tag.
                    If (Not Items Is Nothing) AndAlso Items.ContainsKey(ItemName) Then
                        Dim Item As BusinessObjects.BusinessItem = CType(Items(ItemName), BusinessObjects.BusinessItem)
                        If Item.Properties.Exists(ItemProp) Then
                            PropName = ItemProp
                            BItemName = ItemName
                            BItem = Item
                            AddProp = True
                        End If
                    Else
                        ' For an item that is not opened yet, only the name is stored, with BItem
                        ' Nothing and an empty PropName. GetBusinessItem resolves it later.
                        BItemName = ItemName
                        AddProp = True
                    End If
                Else
                    ' Without a dot, the tag names a property of the base item. It is recorded
                    ' even when the base item lacks that property, but then BItem stays Nothing.
                    Replacement = Replace(Replacement, StartTag, "", , 1)
                    Replacement = StrReverse(Replace(StrReverse(Replacement), EndTag, "", , 1))
                    Replacement = Trim(Replacement)
                    If (Not BaseBItem Is Nothing) AndAlso (BaseBItem.Properties.Exists(Replacement)) Then
                        PropName = Replacement
                        BItem = BaseBItem
                    End If
                    AddProp = True
                End If
            End If
            If AddProp Then
                'Add the element to the list
                Dim Info As OblaTec.BW2Browser.Tools.TagReplacer.TagInfo
                Info.TagName = FieldName
                Info.TagRange = Obj
                Info.BItemName = BItemName
                Info.BItem = BItem
                Info.AdditionalText = AddText
                Info.PropertyName = PropName
                ' The list is written back into the table because a newly created ArrayList would
                ' otherwise not be stored.
                Dim List As ArrayList = CType(Tags(Type), ArrayList)
                If List Is Nothing Then
                    List = New ArrayList
                End If
                List.Add(Info)
                Tags(Type) = List
            End If
        End If
    End Sub

    '-------------------------------------------------------------------------------------------------------------------------------------
    Public Function InvokeFunction(ByVal Tag As String) As String
        ' Marked as applied before anything is evaluated, so ToApply is True even when the item is
        ' unknown and "" is returned.
        m_ToApply = True
        Dim Params As Specialized.StringDictionary = TextConverter.ParseAttributeString(Tag)
        Dim BItemX As String = Params("Item")
        Dim FunX As String = Params("Function")
        Dim ParamsX As String = Params("Params")
        Dim BItem As BusinessObjects.BusinessItem = Nothing
        ' An empty Item attribute targets the base item. A name not present in m_Items leaves
        ' BItem Nothing, and the function returns "".
        If BItemX = "" Then
            BItem = m_BItem
        ElseIf m_Items.ContainsKey(BItemX) Then
            BItem = CType(m_Items(BItemX), BusinessObjects.BusinessItem)
        End If
        If Not BItem Is Nothing Then
            Dim Prms(-1) As Object
            ' Params is split on commas and passed as strings, so "1,abc" becomes two string
            ' arguments. An empty Params leaves a zero-length argument array.
            If ParamsX <> "" Then
                Dim ArOfParams() As String = Split(ParamsX, ",")
                ReDim Prms(ArOfParams.GetUpperBound(0))
                For I As Integer = 0 To ArOfParams.GetUpperBound(0)
                    Prms(I) = ArOfParams(I)
                Next
            End If
            ' Reflection looks up a public instance or static method by name, case-insensitively,
            ' and allows omitted optional parameters. Its return value is converted with CStr.
            Return CStr(BItem.GetType.InvokeMember(FunX, Reflection.BindingFlags.OptionalParamBinding Or Reflection.BindingFlags.FlattenHierarchy Or Reflection.BindingFlags.InvokeMethod Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.IgnoreCase, Nothing, BItem, Prms))
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Opens one item and stores it in m_Items under the Name attribute. The item ID comes from
    ''' evaluating the Path attribute on the base item as "[{Path}]". A name already present is not
    ''' opened again.
    ''' </summary>
    Public Sub OpenItem(ByVal Tag As String)
        Dim Params As Specialized.StringDictionary = TextConverter.ParseAttributeString(Tag)
        Dim Name As String = Params("Name")
        Dim Path As String = Params("Path")
        If Not m_Items.ContainsKey(Name) Then
            Dim Flag As Boolean = True
            Dim ItemX As String = m_BItem.ReplaceSQL("[{" & Path & "}]", False, Nothing, False)
            ' Only a numeric, non-zero ID is opened. Flag stays True on a zero ID, a Nothing
            ' result or an exception, and the Finally block traces that failure.
            If IsNumeric(ItemX) Then
                Dim Item As Long = CLng(ItemX)
                Try
                    If Item <> 0 Then
                        Dim I As BusinessObjects.BusinessItem = m_BItem.OpenItem(Item, BusinessObjects.BusinessItem.OpenStyle.Normal, boi:=Nothing)
                        If Not I Is Nothing Then
                            m_Items.Add(Name, I)
                            Flag = False
                        End If
                    End If
                Catch
                Finally
                    If Flag Then
                        m_BItem.Application.Portal.Trace.BW2Trace(New Exception("Could not open item " & ItemX & " from property " & Path), Me)
                    End If
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Batch form of OpenItem for a list of tag strings. It collects IDs and their types first,
    ''' opens them in a single Portal.OpenItems call, and traces one combined message for paths that
    ''' gave no usable ID.
    ''' </summary>
    Friend Sub OpenItems(ByVal Tags As ArrayList)
        If Tags.Count > 0 Then
            Dim NameHT As New Hashtable
            Dim ItemsHT As New Hashtable
            Dim ErrorText As String = ""
            For I As Integer = 0 To Tags.Count - 1
                Dim Params As Specialized.StringDictionary = TextConverter.ParseAttributeString(CStr(Tags(I)))
                Dim Name As String = Params("Name")
                Dim Path As String = Params("Path")
                If Not m_Items.ContainsKey(Name) Then
                    Dim Flag As Boolean = True
                    Dim ItemX As String = m_BItem.ReplaceSQL("[{" & Path & "}]", False, Nothing, False)
                    If IsNumeric(ItemX) Then
                        Dim Item As Long = CLng(ItemX)
                        If Item <> 0 Then
                            ' Both tables are keyed by item ID. When two names resolve to the same
                            ' ID, only the last name is kept and the item is opened once.
                            ItemsHT(Item) = m_BItem.Portal.GetItemBOID(Item)
                            NameHT(Item) = Name

                            Flag = False
                        End If
                    End If
                    If Flag Then
                        ErrorText &= " ItemID: " & ItemX & " for property: " & Path
                    End If
                End If
            Next
            Try
                ' Keys and Values of the same Hashtable enumerate in matching order, so Items(i)
                ' and Types(i) stay paired.
                Dim Items() As Long = New Long(ItemsHT.Count - 1) {}
                Dim Types() As Long = New Long(ItemsHT.Count - 1) {}
                ItemsHT.Keys.CopyTo(Items, 0)
                ItemsHT.Values.CopyTo(Types, 0)
                Dim BItemsR() As BusinessObjects.BusinessItem = m_BItem.Portal.OpenItems(Items, Types, BusinessObjects.BusinessItem.OpenStyle.Normal, Nothing, Nothing)
                For I As Integer = 0 To BItemsR.GetUpperBound(0)
                    Dim R As BusinessObjects.BusinessItem = BItemsR(I)
                    ' Results are matched back to their tag name through the item ID. If the name
                    ' was opened meanwhile, the new copy is closed so m_Items keeps one item per
                    ' name.
                    Dim RName As String = CType(NameHT(R.ID), String)
                    If m_Items.ContainsKey(RName) Then
                        R.Close()
                    Else
                        m_Items.Add(RName, R)
                    End If
                Next
            Catch ex As Exception
                m_BItem.Application.Portal.Trace.BW2Trace(ex, Me)
            Finally
                If ErrorText <> "" Then
                    m_BItem.Application.Portal.Trace.BW2Trace(New Exception("Could not open items: " & ErrorText), Me)
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' A tag containing "Name=" is read as attributes, with an optional Language. Any other text is
    ''' taken as the field name and translated into the current language.
    ''' </summary>
    Public Function GetTranslation(ByVal Tag As String) As String
        m_ToApply = True
        If Tag.IndexOf("Name=") > -1 Then
            Dim Params As Specialized.StringDictionary = TextConverter.ParseAttributeString(Tag)
            Dim Name As String = If(Params("Name"), "")
            Dim Lang As String = Params("Language")
            If Lang = "" Then
                Return m_BItem.Portal.Translation.GetFieldCurrentCaption(Name, m_BItem.BusinessSolution.GUID)
            End If
            Return m_BItem.Portal.Translation.GetFieldCaption(Name, Lang, m_BItem.BusinessSolution.GUID)
        End If
        Return m_BItem.Portal.Translation.GetFieldCurrentCaption(Tag, m_BItem.BusinessSolution.GUID)
    End Function

    ''' <summary>
    ''' Follows a chain of ID properties through the portal cache, starting on the base item or on
    ''' the opened item named by Item. It returns the final value, formatted as item text when it is
    ''' still an ID.
    ''' </summary>
    Public Function GetCacheTranslation(ByVal Tag As String) As String
        m_ToApply = True
        Dim Params As Specialized.StringDictionary = TextConverter.ParseAttributeString(Tag)
        Dim Path As String = Params("Path")
        Dim Format As String = Params("Format")
        Dim ItemX As String = Params("Item")

        Dim BItem As BusinessObjects.BusinessItem = m_BItem
        If (ItemX <> "") AndAlso m_Items.ContainsKey(ItemX) Then
            BItem = CType(m_Items(ItemX), BusinessObjects.BusinessItem)
        End If

        Dim Res As String = ""
        If Path <> "" Then
            ' Backslashes are treated as slashes. The first path element is evaluated on the item,
            ' and each later element is read from the cache for the current ID while the value
            ' stays numeric.
            Dim Els() As String = Split(Replace(Path, "\", "/"), "/")

            Res = BItem.ReplaceSQL("[{" & Els(0) & "}]", False, Nothing, False)
            If IsNumeric(Res) Then
                For I As Integer = 1 To Els.GetUpperBound(0)
                    If Not IsNumeric(Res) Then
                        Exit For
                    End If
                    Res = BItem.Portal.Cache.GetItemText(CLng(Res), "[{" & Els(I) & "}]")
                Next
            End If
            ' For example, Path "Customer_ID/Country_ID" first gives customer ID 42, then country
            ' ID 7. Because the path ends in "_id", ID 7 is rendered with Format, which defaults
            ' to "Medium".
            If IsNumeric(Res) AndAlso (Path.EndsWith("_id", StringComparison.InvariantCultureIgnoreCase) OrElse (Format <> "")) Then
                If Format = "" Then
                    Format = "Medium"
                End If
                Res = BItem.Portal.Cache.GetItemText(CLng(Res), Format)
            End If
        End If
        BItem = Nothing
        Return Res
    End Function

    ''' <summary>
    ''' Finds the document a tag refers to and returns m_Documents, or Nothing when nothing is
    ''' found. Source "Attachment.x" reads attachments of the base item into temp files. A Path is
    ''' searched on disk first, and then the attachment named by Source is moved there. Optional
    ''' holds ';'-separated name prefixes tried as fallbacks.
    ''' </summary>
    Public Function GetDocuments(ByVal Tag As String) As ArrayList
        m_ToApply = False

        Dim Params As Specialized.StringDictionary = TextConverter.ParseAttributeString(Tag)
        Dim Path As String = If(Params("Path"), "")
        Dim Src As String = If(Params("Source"), "")
        Dim Optional_Prefix As String = If(Params("Optional"), "")

        Dim Optional_Prefixes(-1) As String
        If Optional_Prefix <> "" Then
            Optional_Prefixes = Split(Optional_Prefix, ";")
        End If
        ResetDocuments()

        Dim File As String = ""
        ' With neither Path nor Source but with Optional set, the first attachment whose name
        ' starts with any prefix is taken.
        Dim NoPath As Boolean = (Path = "") AndAlso (Src = "") AndAlso (Optional_Prefix <> "")
        Dim UseAttachment As Boolean = Src.StartsWith("Attachment.")
        If NoPath OrElse UseAttachment Then
            m_BItem.Attachments.Fill()
        End If
        If NoPath Then
            'Look for optional prefixes
            For I As Integer = 0 To Optional_Prefixes.GetUpperBound(0)
                Dim Prefix As String = Optional_Prefixes(I)
                If (Prefix <> "") AndAlso GetAttachmentDocument(Prefix & Src, False) Then
                    Return m_Documents
                End If
            Next
        End If
        If UseAttachment Then
            Src = Replace(Src, "Attachment.", "")
            ' "*" writes every attachment to the temp path, or, when Optional is given, only
            ' attachments whose names start with one of the prefixes.
            If Src = "*" Then
                For I As Integer = 0 To m_BItem.Attachments.Count - 1
                    Dim Att As BusinessObjects.Attachment = m_BItem.Attachments(I)
                    Dim Doc As String = ""
                    If Optional_Prefix = "" Then
                        Doc = GetFilePath(Att.Name, Att.Extension)
                    Else
                        For J As Integer = 0 To Optional_Prefixes.GetUpperBound(0)
                            Dim Prefix As String = Optional_Prefixes(J)
                            If (Prefix <> "") AndAlso Att.Name.StartsWith(Prefix) Then
                                Doc = GetFilePath(Att.Name, Att.Extension)
                            End If
                        Next
                    End If

                    If Doc <> "" Then
                        RememberDocument(Doc, Att)
                    End If
                Next
                If m_Documents.Count > 0 Then
                    m_ToApply = True
                    Return m_Documents
                End If
            ElseIf GetAttachmentDocument(Src, True) Then
                Return m_Documents
            Else
                For I As Integer = 0 To Optional_Prefixes.GetUpperBound(0)
                    Dim Prefix As String = Optional_Prefixes(I)
                    If (Prefix <> "") AndAlso GetAttachmentDocument(Prefix & Src) Then
                        Return m_Documents
                    End If
                Next
            End If
        Else
            ' Tried in this order: Path itself, then Path\Source, then Path\prefix+Source for each
            ' prefix, until one lookup returns a file.
            File = OfficeIntegration.Utilities.FindImageFile(Path)
            If File = "" Then
                File = OfficeIntegration.Utilities.FindImageFile(Path & "\" & Src)
                If (File = "") AndAlso (Optional_Prefix <> "") Then
                    For I As Integer = 0 To Optional_Prefixes.GetUpperBound(0)
                        Dim Prefix As String = Optional_Prefixes(I)
                        If Prefix <> "" Then
                            File = OfficeIntegration.Utilities.FindImageFile(Path & "\" & Prefix & Src)
                            If File <> "" Then
                                Exit For
                            End If
                        End If
                    Next
                End If
            End If
            ' As a last resort, the attachment named Source, or prefix+Source, is copied and moved
            ' into Path with its extension. These files are not recorded for deletion, so they
            ' remain after Dispose.
            If (File = "") AndAlso (Src <> "") Then
                m_BItem.Attachments.Fill()
                For I As Integer = 0 To m_BItem.Attachments.Count - 1
                    Dim Att As BusinessObjects.Attachment = m_BItem.Attachments(I)
                    If String.Compare(Att.Name, Src, True) = 0 Then
                        Dim Fl As String = Att.GetFileCopy()
                        File = Path & "\" & Src & Att.Extension
                        OblaTec.BW2Global.FileTools.AssertPathExists(Path, False)
                        BusinessObjects.FileManager.ForceMove(Fl, File)
                        Exit For
                    ElseIf Optional_Prefix <> "" Then
                        Dim FoundWithoutPrefix As Boolean = False
                        For J As Integer = 0 To Optional_Prefixes.GetUpperBound(0)
                            Dim Prefix As String = Optional_Prefixes(J)
                            If (Prefix <> "") AndAlso (String.Compare(Att.Name, Prefix & Src, True) = 0) Then
                                Dim Fl As String = Att.GetFileCopy()
                                File = Path & "\" & Prefix & Src & Att.Extension
                                OblaTec.BW2Global.FileTools.AssertPathExists(Path, False)
                                BusinessObjects.FileManager.ForceMove(Fl, File)
                                FoundWithoutPrefix = True
                                Exit For
                            End If
                        Next
                        ' Set once a prefixed match has been moved, so the outer attachment loop
                        ' also stops.
                        If FoundWithoutPrefix Then
                            Exit For
                        End If
                    End If
                Next
            End If
            If File <> "" Then
                m_Documents.Add(File)
                m_ToApply = True
                Return m_Documents
            End If
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Writes the attachment bytes to File, overwriting any existing file, and closes the stream
    ''' even on failure. The path is recorded both as a result and for deletion by ResetDocuments.
    ''' </summary>
    Private Sub RememberDocument(ByVal File As String, ByVal Attachment As BusinessObjects.Attachment)
        Dim B() As Byte = Attachment.GetBytes()
        Dim Stream As IO.FileStream = Nothing
        Try
            Stream = New IO.FileStream(File, IO.FileMode.Create, IO.FileAccess.Write)
            Stream.Write(B, 0, B.Length)
        Finally
            If (Not Stream Is Nothing) Then
                Stream.Close()
                Stream = Nothing
            End If
        End Try
        m_Documents.Add(File)
        m_DocumentsToDelete.Add(File)
    End Sub
    ''' <summary>
    ''' Concatenates without adding a separator, so the result depends on TempPath already ending in
    ''' one.
    ''' </summary>
    Private Function GetFilePath(ByVal FileName As String, ByVal Extension As String) As String
        Return m_BItem.Portal.TempPath & FileName & Extension
    End Function
    ''' <summary>
    ''' Returns on the first match only. Exact mode compares whole names case-insensitively and
    ''' names the file after FileName. Otherwise a case-sensitive StartsWith is used, and the file
    ''' keeps the attachment's own name. Attachments must have been filled beforehand.
    ''' </summary>
    Private Function GetAttachmentDocument(ByVal FileName As String, Optional ByVal Exactly As Boolean = True) As Boolean
        For I As Integer = 0 To m_BItem.Attachments.Count - 1
            Dim Att As BusinessObjects.Attachment = m_BItem.Attachments(I)
            If Exactly Then
                If String.Compare(Att.Name, FileName, True) = 0 Then
                    Dim DocFileName As String = GetFilePath(FileName, Att.Extension)
                    RememberDocument(DocFileName, Att)
                    m_ToApply = True
                    Return True
                End If
            Else
                If Att.Name.StartsWith(FileName) Then
                    Dim DocFileName As String = GetFilePath(Att.Name, Att.Extension)
                    RememberDocument(DocFileName, Att)
                    m_ToApply = True
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    Public Function EvaluateIfClause(ByVal Tag As String) As String
        m_ToApply = True
        Dim CondEls() As String
        ' " then " and " else " become ';' case-insensitively, so "a = 1 then Yes else No" splits
        ' into "a = 1", "Yes" and "No". At least two parts are required, since CondEls(1) is
        ' always read.
        Tag = Replace(Tag, " then ", ";", , , CompareMethod.Text)
        Tag = Replace(Tag, " else ", ";", , , CompareMethod.Text)
        CondEls = Split(Tag, ";", , CompareMethod.Text)

        Dim TrueText As String = ""
        Dim Condition As String = ""
        Dim Els As Integer = CondEls.GetUpperBound(0)
        If Els > 1 Then
            TrueText = Trim(CondEls(2))
        End If
        Condition = Trim(CondEls(0))
        'String for replacements
        Condition = Replace(Condition, "<>", ";;", , , CompareMethod.Text)
        'Special check
        Try
            ' If an unreplaced tag remains, the text from it up to the first '>' becomes "null".
            ' For example, "<Item.Caption> = ABC" turns into "null = ABC". Only the first such tag
            ' is replaced, and any error here leaves the condition unchanged.
            Dim Ind As Integer = InStr(Condition, BW2Browser.Tools.OfficeIntegration.Word.Application.StartTag, CompareMethod.Text)
            If (Ind > 0) Then
                Dim Start As String = Condition.Substring(0, Ind - 1)
                Dim Last As String = Condition.Substring(Condition.IndexOf(">") + 1)
                Condition = Start + "null" + Last
            End If
        Catch ex As Exception
        End Try
        'Original String back
        Condition = Replace(Condition, ";;", "<>", , , CompareMethod.Text)
        ' The first and second parts plus the optional third part are handed to
        ' TextConverter.EvalIf, which produces the result text.
        Return TextConverter.EvalIf(Condition, Trim(CondEls(1)), TrueText)
    End Function

    ''' <summary>
    ''' Only DataType "date" is handled. An empty Source gives "", "currentdate" gives the current
    ''' time, and a parsable date is formatted with ValueFormat. Everything else returns Nothing,
    ''' with ToApply False.
    ''' </summary>
    Public Function GetFormattedText(ByVal Tag As String) As String
        m_ToApply = False
        Dim Params As Specialized.StringDictionary = TextConverter.ParseAttributeString(Tag)
        Dim Src As String = If(Params("Source"), "")
        Dim DataType As String = If(Params("DataType"), "")
        Dim ValueFormat As String = If(Params("ValueFormat"), "")

        ' Source is lower-cased before IsDate, so date parsing sees the lower-cased text.
        Src = Src.Trim.ToLower(Globalization.CultureInfo.InvariantCulture)
        DataType = DataType.Trim.ToLower(Globalization.CultureInfo.InvariantCulture)
        If DataType = "date" Then
            If Src = "" Then
                m_ToApply = True
                Return ""
            ElseIf Src = "currentdate" Then
                m_ToApply = True
                Return Format(DateTime.Now, ValueFormat)
            ElseIf IsDate(Src) Then
                m_ToApply = True
                Return Format(CDate(Src), ValueFormat)
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the zero-based Index-th piece of Source split on Delimiter, which is matched
    ''' case-insensitively. For example, Source "a;b;c" with Delimiter ";" and Index 1 gives "b". A
    ''' missing, non-numeric or out-of-range index gives Nothing.
    ''' </summary>
    Public Function GetPartOfText(ByVal Tag As String) As String
        m_ToApply = False
        Dim Params As Specialized.StringDictionary = TextConverter.ParseAttributeString(Tag)
        Dim Src As String = Params("Source")
        Dim Delimiter As String = Params("Delimiter")
        Dim IndexX As String = Params("Index")

        Dim Index As Integer
        If (IndexX <> "") AndAlso IsNumeric(IndexX) Then
            Index = CInt(IndexX)
            Dim ar() As String = Split(Src, Delimiter, , Microsoft.VisualBasic.CompareMethod.Text)
            If (ar.GetUpperBound(0) >= 0) AndAlso (Index >= 0) AndAlso (Index <= ar.GetUpperBound(0)) Then
                m_ToApply = True
                Return ar(Index)
            End If
        End If
        Return Nothing
    End Function

#End Region

#Region "Replacing processing"

    Private m_BItem As BusinessObjects.BusinessItem
    Private m_Prefix As String = ""
    ''' <summary>
    ''' Maps the name given in an OpenItem tag to the opened BusinessItem. These items belong to
    ''' this instance and are closed in Dispose.
    ''' </summary>
    Private m_Items As New System.Collections.Hashtable
    ''' <summary>
    ''' Filled by the public AddField, keyed by TagType, with an ArrayList of TagInfo as each value.
    ''' </summary>
    Friend m_Properties As New System.Collections.Hashtable

    ''' <summary>
    ''' m_Documents holds the paths returned by GetDocuments. m_DocumentsToDelete holds only the
    ''' temp files written here, which ResetDocuments deletes.
    ''' </summary>
    Private m_Documents As New ArrayList
    Private m_DocumentsToDelete As New ArrayList
    Private m_ToApply As Boolean = False
#End Region

End Class

End Namespace
