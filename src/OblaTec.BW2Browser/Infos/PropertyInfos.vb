' PropertyInfos keeps an array of PropertyInfo descriptors and fills it from a Table (given
' directly or as serialized bytes) or from a binary cache stream, which it can also write back.
' While loading, two hashtables map each lowercased property name, and each lowercased
' "field_name" pair, to the item's array index, so either key finds the same PropertyInfo. The
' lookup members (Item, KeyExists, FindProperty, FindPropertiesWithRelations) read those
' hashtables, so ReadFromTable, ReadFromBytes or ReadFromStream must run before them. The
' constructor only sets up an empty array, and enumeration walks the array in index order.
Imports System.Collections.Generic
Imports OblaTec.BW2Browser.BusinessObjects.BusinessProperty
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global

Namespace Infos
    Public Class PropertyInfos
        Implements IEnumerable(Of PropertyInfo)

        ''' <summary>
        ''' Written into the cache header right after the -1 marker; ReadFromStream accepts any
        ''' version from 2 up and hands it on to each item's reader.
        ''' </summary>
        Private Const FileVersion As Integer = 10
        ''' <summary>
        ''' Both hashtables store indexes into this array, so it must not be reordered or resized
        ''' without rebuilding them.
        ''' </summary>
        Private m_Items() As PropertyInfo
        ''' <summary>
        ''' Lowercased PropertyName to array index; Hashtable.Add makes a duplicate name
        ''' (case-insensitive) throw while loading.
        ''' </summary>
        Private m_Keys1 As Hashtable
        ''' <summary>
        ''' Lowercased Field &amp; "_" &amp; Name to array index, e.g. field "cust" and name "Name"
        ''' give key "cust_name"; only rows with a non-empty field get an entry.
        ''' </summary>
        Private m_FieldKeys As Hashtable
        ''' <summary>
        ''' Shared zero-length result for FindPropertiesWithRelations, so callers get an empty array
        ''' rather than Nothing when nothing matches.
        ''' </summary>
        Private Shared EmptyPropertyInfoArray() As PropertyInfo = New PropertyInfo() {}

        Friend m_ID_Field As PropertyInfo
        Friend m_BOID_Field As PropertyInfo

        Friend Sub New()
            ' A zero-length array makes Count return 0 and lets the enumerators yield nothing
            ' before any load.
            ReDim m_Items(-1)
        End Sub

        Friend Sub ReadFromBytes(ByVal b() As Byte)
            ' Nothing or empty bytes leave the current items and hashtables unchanged.
            If Not b Is Nothing AndAlso b.Length > 0 Then
                Dim t As New Table
                t.SetBytes(b)
                ReadFromTable(t)
            End If
        End Sub

        ''' <summary>
        ''' Builds one PropertyInfo per row. Optional columns are guarded by Columns.Exists so older
        ''' table layouts still load, but Default, Min, Max, BrowseGUID, ValidationRuleSQL,
        ''' UpdateParent, Tag1-3, Description, Read and Write are read unguarded. Both hashtables
        ''' are replaced, so a reload discards earlier keys.
        ''' </summary>
        Friend Sub ReadFromTable(ByVal tb As Table)
            Dim i As Integer
            ReDim m_Items(tb.RowCount - 1)
            m_Keys1 = New Hashtable()
            m_FieldKeys = New Hashtable()
            ' j is incremented for every row, so it always equals i and the final trim keeps every
            ' row.
            Dim j As Integer = 0
            For i = 0 To tb.RowCount - 1
                m_Items(j) = New PropertyInfo()
                With m_Items(j)
                    .m_Name = CStr(tb.GetValue(i, "PropertyName"))
                    If tb.Columns.Exists("Table") Then .m_Table = CStr(tb.GetValue(i, "Table"))
                    If tb.Columns.Exists("Field") Then
                        Try
                            ' A value that fails conversion to String falls back to "", which also
                            ' keeps the row out of the field-key table.
                            .m_Field = CStr(tb.GetValue(i, "Field")).ToLower(Globalization.CultureInfo.InvariantCulture)
                        Catch
                            .m_Field = ""
                        End Try
                    End If
                    ' Select Case True takes the first true case, so a non-empty SQLDatatype wins
                    ' over the stored Datatype; if neither applies, the item keeps PropertyInfo's
                    ' default data type.
                    Select Case True
                        Case tb.Columns.Exists("SQLDatatype") AndAlso CStr(tb.GetValue(i, "SQLDatatype")) <> ""
                            .m_DataType = GetPropertyDatatype(CStr(tb.GetValue(i, "SQLDatatype")))
                            'one exception added in version 5.1
                            If .m_DataType = BusinessPropertyDataTypeEnum.tInteger AndAlso .m_Name.EndsWith("_id", StringComparison.InvariantCultureIgnoreCase) AndAlso Not .m_Name.StartsWith("item_", StringComparison.InvariantCultureIgnoreCase) Then
                                ' Integer columns named like "customer_id" become tID, while
                                ' "item_customer_id" stays tInteger; both checks ignore case.
                                .m_DataType = BusinessPropertyDataTypeEnum.tID
                            End If
                        Case tb.Columns.Exists("Datatype")
                            .m_DataType = CType(tb.GetValue(i, "Datatype"), BusinessPropertyDataTypeEnum)
                    End Select

                    ' Runs after both type rules, so a configured binary-persisted text column is
                    ' forced to tString whatever its SQL type.
                    If Portal.CurrentInstance.ConfigurationInfo.IsBinaryPersistedTextColumn(.Name) Then
                        .m_DataType = BusinessPropertyDataTypeEnum.tString
                    End If

                    If tb.Columns.Exists("PropertyType") Then
                        .m_PropertyType = CType(tb.GetValue(i, "PropertyType"), PropertyInfo.PropertyTypeEnum)
                    ' Without a PropertyType column the type is inferred only for ID/integer names
                    ' with exactly one underscore. The suffix checks are case-sensitive:
                    ' "Order_ID" becomes ID and "Order_BOID" becomes BOID, but "order_id" and
                    ' "Order_Line_ID" get no type.
                    ElseIf .m_DataType = BusinessPropertyDataTypeEnum.tID OrElse .m_DataType = BusinessPropertyDataTypeEnum.tInteger Then
                        If .m_Name.Split("_".ToCharArray).Length = 2 Then
                            'potential typeID or typeBOID
                            If .m_Name.EndsWith("_ID") Then
                                .m_PropertyType = PropertyInfo.PropertyTypeEnum.ID
                            ElseIf .m_Name.EndsWith("_BOID") Then
                                .m_PropertyType = PropertyInfo.PropertyTypeEnum.BOID
                            End If
                        End If
                    End If
                    If tb.Columns.Exists("ContentType") Then .m_ContentType = CType(tb.GetValue(i, "ContentType"), PropertyInfo.ContentType)
                    If tb.Columns.Exists("Editable") Then .m_Editable = CType(tb.GetValue(i, "Editable"), PropertyInfo.Editable)
                    If tb.Columns.Exists("DeleteMethod") Then
                        ' The copy behaviour follows the delete method: KillItem copies the item,
                        ' KillReference copies the reference, anything else copies nothing.
                        ' Without a DeleteMethod column CopyType keeps its default.
                        .m_DeleteType = CType(tb.GetValue(i, "DeleteMethod"), PropertyInfo.DeleteTypeEnum)
                        Select Case .m_DeleteType
                            Case PropertyInfo.DeleteTypeEnum.KillItem
                                .m_CopyType = PropertyInfo.CopyTypeEnum.CopyItem
                            Case PropertyInfo.DeleteTypeEnum.KillReference
                                .m_CopyType = PropertyInfo.CopyTypeEnum.CopyReference
                            Case Else
                                .m_CopyType = PropertyInfo.CopyTypeEnum.None
                        End Select
                    End If
                    .m_Default = CStr(tb.GetValue(i, "Default"))
                    .m_Min = CStr(tb.GetValue(i, "Min"))
                    .m_Max = CStr(tb.GetValue(i, "Max"))
                    .m_BrowseGUID = CStr(tb.GetValue(i, "BrowseGUID"))
                    .m_ValidationRuleSQL = CStr(tb.GetValue(i, "ValidationRuleSQL"))
                    .m_UpdateParentStatement = CStr(tb.GetValue(i, "UpdateParent"))

                    If tb.Columns.Exists("MaxLength") Then .m_MaxLength = CInt(tb.GetValue(i, "MaxLength"))
                    If tb.Columns.Exists("AllowNull") Then .m_AllowNull = CBool(tb.GetValue(i, "AllowNull"))

                    .m_Tags(0) = CStr(tb.GetValue(i, "Tag1"))
                    .m_Tags(1) = CStr(tb.GetValue(i, "Tag2"))
                    .m_Tags(2) = CStr(tb.GetValue(i, "Tag3"))
                    .m_Description = CStr(tb.GetValue(i, "Description"))
                    .m_Read = CStr(tb.GetValue(i, "Read"))
                    .m_Write = CStr(tb.GetValue(i, "Write"))

                    Dim b() As Byte
                    Try
                        ' ListItems holds a nested serialized Table with Key and optional
                        ' CaptionKey columns; a value that cannot be cast to bytes counts as no
                        ' list.
                        b = CType(tb.GetValue(i, "ListItems"), Byte())
                    Catch
                        b = Nothing
                    End Try
                    If Not b Is Nothing AndAlso b.Length > 0 Then
                        Dim t As New Table
                        Dim k As Integer
                        t.SetBytes(b)
                        ' One list entry per row of the nested table, in row order.
                        ReDim .m_ListItems(t.RowCount - 1)
                        For k = 0 To t.RowCount - 1
                            .m_ListItems(k).Key = CStr(t.GetValue(k, "Key"))
                            If t.Columns.Exists("CaptionKey") Then
                                .m_ListItems(k).CaptionKey = CStr(t.GetValue(k, "CaptionKey"))
                            Else
                                .m_ListItems(k).CaptionKey = ""
                            End If
                        Next
                    Else
                        ' No list means a zero-length array, not Nothing.
                        ReDim .m_ListItems(-1)
                    End If
                    If tb.Columns.Exists("ListStrict") Then .m_ListStrict = CBool(tb.GetValue(i, "ListStrict"))
                    If tb.Columns.Exists("RegularExpression") Then .m_RegularExpression = CStr(tb.GetValue(i, "RegularExpression"))
                    If tb.Columns.Exists("TriggerPrecondition") Then
                        .m_TriggerPrecondition = CStr(tb.GetValue(i, "TriggerPrecondition"))
                        .m_TriggerStatement = CStr(tb.GetValue(i, "TriggerStatement"))
                        .m_TriggerEverytime = CType(tb.GetValue(i, "TriggerEveryTime"), PropertyInfo.TriggerOccurence)
                    End If
                    If tb.Columns.Exists("UniqueStatement") Then .m_UniqueStatement = CStr(tb.GetValue(i, "UniqueStatement"))
                    If tb.Columns.Exists("AutoNumber") Then
                        .m_AutoNumber = CType(tb.GetValue(i, "AutoNumber"), PropertyInfo.AutoNumberType)
                        .m_AutoNumberKey = CStr(tb.GetValue(i, "AutoNumberKey"))
                    End If
                    If tb.Columns.Exists("LookUp") Then
                        .m_LookUp = CType(tb.GetValue(i, "LookUp"), PropertyInfo.LookUpType)
                        .m_LookUpKey = CStr(tb.GetValue(i, "LookUpKey"))
                        .m_LookUpDestinationField = CStr(tb.GetValue(i, "LookUpDestField"))
                    End If
                    ' Registers the row index i, which equals j here; a second property with the
                    ' same name in any casing makes Add throw and aborts the load.
                    m_Keys1.Add(.m_Name.ToLower(Globalization.CultureInfo.InvariantCulture), i)
                    If .m_Field <> "" Then
                        ' The key joins the already lowercased field and the name, e.g. "orders"
                        ' and "Total" give "orders_total" after lowercasing.
                        Dim k As String = .m_Field & "_" & .m_Name
                        m_FieldKeys.Add(k.ToLower(Globalization.CultureInfo.InvariantCulture), i)
                    End If
                    If tb.Columns.Exists("SQL_Calculation") Then .m_SQLCalculation = CStr(tb.GetValue(i, "SQL_Calculation"))
                    If tb.Columns.Exists("SynchronizeWithProperty") Then .m_SynchronizeWithProperty = CStr(tb.GetValue(i, "SynchronizeWithProperty"))
                    If tb.Columns.Exists("RequiresValue") Then .m_RequiresValue = CBool(tb.GetValue(i, "RequiresValue"))
                    If tb.Columns.Exists("RecommendedValue") Then .m_RecommendedValue = CBool(tb.GetValue(i, "RecommendedValue"))
                    If tb.Columns.Exists("UpdateParentBOProperty") Then .m_UpdateParentBOProperty = CStr(tb.GetValue(i, "UpdateParentBOProperty"))
                    If tb.Columns.Exists("UpdateParentUpdateProperty") Then .m_UpdateParentUpdateProperty = CStr(tb.GetValue(i, "UpdateParentUpdateProperty"))
                    If tb.Columns.Exists("ValidationRuleRecommendedSQL") Then .m_ValidationRuleRecommendedSQL = CStr(tb.GetValue(i, "ValidationRuleRecommendedSQL"))
                    If tb.Columns.Exists("UniqueValue") Then .m_UniqueValue = CBool(tb.GetValue(i, "UniqueValue"))
                    If tb.Columns.Exists("RefreshRelatedItem") Then .m_RefreshRelatedItem = CBool(tb.GetValue(i, "RefreshRelatedItem"))
                    If tb.Columns.Exists("ValidationRuleRecommendedSQL") Then .m_ValidationRuleRecommendedSQL = CStr(tb.GetValue(i, "ValidationRuleRecommendedSQL"))

                End With
                j += 1
            Next
            ' Trims the array to the rows actually built; with zero rows this yields an empty
            ' array.
            ReDim Preserve m_Items(j - 1)
        End Sub

        ''' <summary>
        ''' Maps a SQL type name, ignoring case, to a data type. Any unlisted name falls back to
        ''' tString. timestamp, binary and varbinary map to tBinary, while image maps to tBytes.
        ''' </summary>
        Friend Shared Function GetPropertyDatatype(ByVal s As String) As BusinessPropertyDataTypeEnum
            Select Case s.ToLower(Globalization.CultureInfo.InvariantCulture)
                Case "bigint", "int", "smallint", "tinyint"
                    Return BusinessPropertyDataTypeEnum.tInteger
                Case "bit"
                    Return BusinessPropertyDataTypeEnum.tBoolean
                Case "decimal", "numeric", "money", "smallmoney", "float", "real"
                    Return BusinessPropertyDataTypeEnum.tDecimal
                Case "date", "datetime", "smalldatetime"
                    Return BusinessPropertyDataTypeEnum.tDate
                Case "char", "varchar", "nchar", "nvarchar", "text", "ntext"
                    Return BusinessPropertyDataTypeEnum.tString
                Case "timestamp"
                    Return BusinessPropertyDataTypeEnum.tBinary
                Case "binary", "varbinary"
                    Return BusinessPropertyDataTypeEnum.tBinary
                Case "uniqueidentifier"
                    Return BusinessPropertyDataTypeEnum.tGUID
                Case "image"
                    Return BusinessPropertyDataTypeEnum.tBytes
                Case Else
                    Return BusinessPropertyDataTypeEnum.tString
            End Select
        End Function

        Public ReadOnly Property Count() As Integer
            <System.Diagnostics.DebuggerStepThrough()>
            Get
                ' Zero before any load, since the constructor creates an empty array.
                Return m_Items.Length
            End Get
        End Property

        <System.Diagnostics.DebuggerStepThrough()>
        Public Function KeyExists(ByVal Key As String) As Boolean
            ' Checks names before field keys; an empty or Nothing key skips the block and the
            ' function returns False.
            If Key <> "" Then
                Return m_Keys1.ContainsKey(Key.ToLower(Globalization.CultureInfo.InvariantCulture)) OrElse m_FieldKeys.ContainsKey(Key.ToLower(Globalization.CultureInfo.InvariantCulture))
            End If
        End Function

        Default Public ReadOnly Property Item(ByVal Key As String) As PropertyInfo
            <System.Diagnostics.DebuggerStepThrough()>
            Get
                ' The name table is searched before the field-key table, so if one item's name
                ' equals another's "field_name" key, the named item wins. Unknown keys throw
                ' ArgumentException with the lowercased key.
                If Key = "" Then Throw New ArgumentException("unknown key: ''")
                Key = Key.ToLower(Globalization.CultureInfo.InvariantCulture)
                If m_Keys1.ContainsKey(Key) Then Return m_Items(CInt(m_Keys1(Key.ToLower(Globalization.CultureInfo.InvariantCulture))))
                If m_FieldKeys.ContainsKey(Key) Then Return m_Items(CInt(m_FieldKeys(Key.ToLower(Globalization.CultureInfo.InvariantCulture))))
                Throw New ArgumentException("unknown key: '" & Key & "'")
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As PropertyInfo
            <System.Diagnostics.DebuggerStepThrough()>
            Get
                ' An out-of-range index throws ArgumentException rather than
                ' IndexOutOfRangeException.
                If Index < 0 OrElse Index > m_Items.GetUpperBound(0) Then Throw New ArgumentException("index out of range")
                Return Me.m_Items(Index)
            End Get
        End Property

        Friend Sub WriteToStream(ByVal bw As IO.BinaryWriter)
            ' The header is the -1 marker, FileVersion, then the item count, followed by each
            ' item's own record; ReadFromStream reads the same order.
            bw.Write(-1)
            bw.Write(FileVersion)
            bw.Write(m_Items.Length)
            For i As Integer = 0 To m_Items.GetUpperBound(0)
                m_Items(i).WriteToStream(bw)
            Next
        End Sub

        Friend Sub ReadFromStream(ByVal br As IO.BinaryReader)
            Dim i As Integer
            i = br.ReadInt32 'old stuff
            ' A first value other than -1 marks a cache in an older layout, which is rejected
            ' instead of being parsed.
            If i <> -1 Then Throw New BW2Exception("old property info cache file")
            Dim version As Integer = br.ReadInt32 'should be at least 2
            If version < 2 Then Throw New BW2Exception("too old version (" & version & " instead of 2)")
            i = br.ReadInt32
            ' Sizes the array from the stored count; a count of 0 gives an empty array.
            ReDim m_Items(i - 1)
            m_Keys1 = New Hashtable
            m_FieldKeys = New Hashtable
            For i = 0 To m_Items.Length - 1
                m_Items(i) = New PropertyInfo
                ' The header version is passed to every item so each can read the record layout of
                ' the writing version.
                m_Items(i).ReadFromStream(br, version)
                ' Rebuilds both hashtables the same way ReadFromTable does, so lookups act the
                ' same whichever source was loaded.
                m_Keys1.Add(m_Items(i).m_Name.ToLower(Globalization.CultureInfo.InvariantCulture), i)
                If m_Items(i).m_Field <> "" Then
                    Dim k As String = m_Items(i).m_Field & "_" & m_Items(i).m_Name
                    m_FieldKeys.Add(k.ToLower(Globalization.CultureInfo.InvariantCulture), i)
                End If
            Next
        End Sub

        ''' <summary>
        ''' An exact name or "field_name" key wins. Otherwise it returns the first item in array
        ''' order whose name ends with the text, ignoring case, or Nothing. For example, "id" with
        ''' no exact key could return "Customer_ID".
        ''' </summary>
        Public Function FindProperty(ByVal NameEndsWith As String) As PropertyInfo
            NameEndsWith = NameEndsWith.ToLower(Globalization.CultureInfo.InvariantCulture)
            If KeyExists(NameEndsWith) Then Return Item(NameEndsWith)
            For i As Integer = 0 To m_Items.Length - 1
                If m_Items(i).Name.EndsWith(NameEndsWith, StringComparison.InvariantCultureIgnoreCase) Then Return m_Items(i)
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns only properties with a non-empty BrowseGUID. An exact key gives at most one
        ''' result, and an exact match without a BrowseGUID gives an empty result even if other
        ''' names end with the text. Otherwise every suffix match is returned in array order.
        ''' </summary>
        Public Function FindPropertiesWithRelations(ByVal NameEndsWith As String) As PropertyInfo()
            NameEndsWith = NameEndsWith.ToLower(Globalization.CultureInfo.InvariantCulture)
            If KeyExists(NameEndsWith) Then
                If Item(NameEndsWith).BrowseGUID <> "" Then Return New PropertyInfo() {Item(NameEndsWith)}
                Return EmptyPropertyInfoArray
            Else
                ' Sized for the worst case that every item matches, then trimmed to the k matches
                ' found.
                Dim r(m_Items.Length - 1) As PropertyInfo
                Dim k As Integer = 0
                For i As Integer = 0 To m_Items.Length - 1
                    If m_Items(i).Name.EndsWith(NameEndsWith, StringComparison.InvariantCultureIgnoreCase) AndAlso
                        Not m_Items(i).BrowseGUID = "" Then
                        r(k) = m_Items(i)
                        k += 1
                    End If
                Next
                If k > 0 Then
                    ReDim Preserve r(k - 1)
                    Return r
                End If
                Return EmptyPropertyInfoArray
            End If
        End Function

        Private Function GetEnumeratorInterface() As IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            ' The non-generic enumerator walks the array directly and yields the same order as the
            ' generic iterator.
            Return m_Items.GetEnumerator()
        End Function

        Public Iterator Function GetEnumerator() As IEnumerator(Of PropertyInfo) Implements IEnumerable(Of PropertyInfo).GetEnumerator
            ' Yields items in index order, the order in which they were loaded.
            For i As Integer = 0 To m_Items.Length - 1
                Yield m_Items(i)
            Next
        End Function
    End Class
End Namespace
