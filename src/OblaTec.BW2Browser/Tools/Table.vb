' Keeps a column-oriented table in memory. Each column holds typed storage arrays indexed by base
' row, and the structure's sort order maps each visible row position to a base row. Values are
' read and written either by visible row (GetValue, SetValue) or by base row (the BaseRow
' variants). Writes through SetValue, SetBaseRowValue and UpdateByItemID follow a fixed order:
' take the row out of the cached multi-key indexes, store the value, retranslate child columns,
' then put the row back. Item labels are queued and resolved in one batch. Text comparison mode
' makes every string "=" below case-insensitive.
Option Compare Text
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.TimeZoneConversion
Imports OblaTec.BW2Global

Namespace Tools
Partial Public Class Table

    ''' <summary>
    ''' A single shared trace source named "Portal.Database.Table", common to every table instance.
    ''' </summary>
    Public Shared ReadOnly tsDatabaseTable As New TraceSource("Portal.Database.Table")

    ''' <summary>
    ''' Owns the row data, column storage, row counts, sort order and current row. It is Friend so
    ''' the helper classes built with Me can reach it. Clear replaces it wholesale.
    ''' </summary>
    Friend m_T As New TableStructure(Me)
    Private m_Rows As New Rows(Me)
    ''' <summary>
    ''' Name lookup over the structure's columns. AddCols rebuilds it after every load. Clear
    ''' replaces the object, so a Columns reference taken before Clear no longer reflects this
    ''' table.
    ''' </summary>
    Private m_Columns As New Columns(Me)
    Private m_SortIndices As New SortIndexes(Me)
    Private m_Filters As New Filters(Me)
    ''' <summary>
    ''' Set only on tables built by ExtractStreamColumns.
    ''' </summary>
    Private m_IsExtractedStreamTable As Boolean = False

    ''' <summary>
    ''' Both arguments are visible row positions. -1 means there is no current row.
    ''' </summary>
    Public Delegate Sub CurrentRowIndexChangedEventHandler(ByVal NewIndex As Integer, ByVal OldIndex As Integer)
    Public Event CurrentRowIndexChanged As CurrentRowIndexChangedEventHandler

    ''' <summary>
    ''' Raised only while RaiseValueChanged is true. SetValue passes the visible row index,
    ''' UpdateByItemID passes the base row index, and SetBaseRowValue raises nothing.
    ''' </summary>
    Public Delegate Sub ChangedEventHandler(ByVal RowIndex As Integer, ByVal ColIndex As Integer)
    Public Event Changed As ChangedEventHandler

    Private m_RaiseValueChanged As Boolean = False
    ''' <summary>
    ''' Starts with no columns, no sort fields and no current row (-1). Clear restores this same
    ''' empty state.
    ''' </summary>
    Public Sub New()
        m_T.Columns = New ColumnStructure() {} 'This was done directly in m_T declaration but its forbidden in vb.net 2005
        m_T.SortFields = New SortkeyStructure() {} 'This was done directly in m_T declaration but its forbidden in vb.net 2005
        m_T.CurrentRowIndex = -1
    End Sub

    Public Sub Save(ByVal FileName As String)
        m_T.Save(FileName)
    End Sub

    ''' <summary>
    ''' The file is opened read-only, and the reader and stream are closed even if parsing fails. A
    ''' parse error propagates before AddCols, so the name lookup is rebuilt only after a successful
    ''' read.
    ''' </summary>
    Public Sub Load(ByVal Filename As String)
        Dim fs As New System.IO.FileStream(Filename, System.IO.FileMode.Open, IO.FileAccess.Read)
        Dim br As New System.IO.BinaryReader(fs)
        Try
            Me.m_T.CreateFromBinaryReader(br, False)
        Finally
            br.Close()
            fs.Close()
        End Try
        AddCols()
    End Sub

    Public Sub WriteToBinaryWriter(ByVal bw As System.IO.BinaryWriter)
        Me.m_T.WriteToBinaryWriter(bw)
    End Sub

    ''' <summary>
    ''' Reads without time zone conversion.
    ''' </summary>
    Public Sub CreateFromBinaryReader(ByVal br As System.IO.BinaryReader)
        Me.m_T.CreateFromBinaryReader(br, False)
        Me.AddCols()
    End Sub

    ''' <summary>
    ''' Every read of the structure must be followed by AddCols. Otherwise lookups by column name
    ''' would still describe the previous columns.
    ''' </summary>
    Public Sub CreateFromBinaryReader(ByVal br As System.IO.BinaryReader, ByVal doTimeZoneConversion As Boolean)
        Me.m_T.CreateFromBinaryReader(br, doTimeZoneConversion)
        Me.AddCols()
    End Sub
    ''' <summary>
    ''' Serializes the whole table into the layout that SetBytes, and so Clone, reads back.
    ''' </summary>
    Public Function GetBytes() As Byte()
        Dim ms As New System.IO.MemoryStream
        Dim bw As New System.IO.BinaryWriter(ms)
        Me.WriteToBinaryWriter(bw)
        Dim retval() As Byte = ms.ToArray
        bw.Close()
        ms.Close()
        Return retval
    End Function

    ''' <summary>
    ''' Nothing or an empty array gives an empty table rather than an error. If parsing fails, the
    ''' table is cleared so it is not left half-loaded, and the error is rethrown as a BW2Exception
    ''' with the original as inner exception.
    ''' </summary>
    Public Sub SetBytes(ByVal b() As Byte)
        If b Is Nothing OrElse b.Length = 0 Then
            Me.Clear()
            Exit Sub
        End If
        Dim ms As New System.IO.MemoryStream(b)
        Dim br As New System.IO.BinaryReader(ms)
        Try
            Me.CreateFromBinaryReader(br)
        Catch ex As Exception
            Me.Clear()
            Throw New BW2Exception("unable to setbytes: " & ex.Message, ex)
        Finally
            br.Close()
            ms.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Writes the same bytes as GetBytes, preceded by a four-byte Int32 zero. SetStreamRowBytes and
    ''' ExtractStreamColumn skip that prefix, so bytes from GetBytes and from this method are not
    ''' interchangeable.
    ''' </summary>
    Public Function GetStreamRowBytes() As Byte()
        Dim ms As New System.IO.MemoryStream
        Dim bw As New System.IO.BinaryWriter(ms)
        bw.Write(0)
        Me.WriteToBinaryWriter(bw)
        Dim retval() As Byte = ms.ToArray
        bw.Close()
        ms.Close()
        Return retval
    End Function

    Public Sub SetStreamRowBytes(ByVal b() As Byte)
        If b Is Nothing OrElse b.Length = 0 Then
            Me.Clear()
            Exit Sub
        End If
        Dim ms As New System.IO.MemoryStream(b)
        Dim br As New System.IO.BinaryReader(ms)
        ' Discards the Int32 prefix written by GetStreamRowBytes. This read sits outside the Try,
        ' so a buffer of one to three bytes fails with an end-of-stream error and the table is not
        ' cleared.
        br.ReadInt32() 'dummy read
        Try
            Me.CreateFromBinaryReader(br)
        Catch ex As Exception
            Me.Clear()
            ' Unlike SetBytes, the wrapper here is a plain Exception, so a handler catching only
            ' BW2Exception will not see it.
            Throw New Exception("unable to setbytes: " & ex.Message, ex)
        End Try
        br.Close()
        ms.Close()
    End Sub


    Public ReadOnly Property Columns() As Columns
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return Me.m_Columns
        End Get
    End Property

    Public ReadOnly Property Rows() As Rows
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return Me.m_Rows
        End Get
    End Property

    Public ReadOnly Property SortIndexes() As SortIndexes
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return Me.m_SortIndices
        End Get
    End Property

    Public ReadOnly Property Filters() As Filters
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return Me.m_Filters
        End Get
    End Property

    ''' <summary>
    ''' Number of rows reachable by visible row index through the sort order. Every visible-row
    ''' method checks its index against this count.
    ''' </summary>
    Public ReadOnly Property RowCount() As Integer
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return Me.m_T.RowCount
        End Get
    End Property

    ''' <summary>
    ''' Number of stored rows in base order. The BaseRow methods and the index building check
    ''' against this count instead of RowCount.
    ''' </summary>
    Public ReadOnly Property BaseRowCount() As Integer
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return Me.m_T.BaseRowCount
        End Get
    End Property

    ''' <summary>
    ''' The setter stores any value without a range check. The event fires only on a real change and
    ''' carries the new and old index.
    ''' </summary>
    Public Property CurrentRowIndex() As Integer
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return Me.m_T.CurrentRowIndex
        End Get
        Set(ByVal Value As Integer)
            If Me.m_T.CurrentRowIndex <> Value Then
                Dim old As Integer = Me.m_T.CurrentRowIndex
                Me.m_T.CurrentRowIndex = Value
                RaiseEvent CurrentRowIndexChanged(Me.m_T.CurrentRowIndex, old)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Controls whether SetValue and UpdateByItemID raise Changed after each stored value.
    ''' </summary>
    Public Property RaiseValueChanged() As Boolean
        Get
            Return m_RaiseValueChanged
        End Get
        Set(ByVal Value As Boolean)
            m_RaiseValueChanged = Value
        End Set
    End Property

    Public ReadOnly Property IsExtractedStreamTable() As Boolean
        Get
            Return m_IsExtractedStreamTable
        End Get
    End Property

    ''' <summary>
    ''' Negative values are stored as 0, e.g. -3 becomes 0. A real change retranslates every
    ''' translated column in the new language. Setting the current value again does nothing.
    ''' </summary>
    Public Property LanguageNumber() As Integer
        Get
            Return m_T.m_LanguageNumber
        End Get
        Set(ByVal Value As Integer)
            If Value < 0 Then Value = 0
            If m_T.m_LanguageNumber <> Value Then
                m_T.m_LanguageNumber = Value
                RetranslateColumns()
            End If
        End Set
    End Property
    ''' <summary>
    ''' The container is asked for the service on first access only, so a table that never resolves
    ''' labels never fetches it.
    ''' </summary>
    Private ReadOnly businessItemTextServiceLazy As New Lazy(Of IBusinessItemTextService)(Function() Nortavex.ContainerFactory.GetItem(Of IBusinessItemTextService)(Nothing))

    Public ReadOnly Property BusinessItemTextService As IBusinessItemTextService
        Get
            Return businessItemTextServiceLazy.Value
        End Get
    End Property
    ''' <summary>
    ''' The row whose first column holds the key (as GetRowIndex(key, 0)).
    ''' </summary>
    Public Function GetRowIndex(ByVal key As Object) As Integer
        Return Me.GetRowIndex(key, 0)
    End Function

    ''' <summary>
    ''' An unknown name throws instead of returning -1.
    ''' </summary>
    Public Function GetRowIndex(ByVal key As Object, ByVal ColumnName As String) As Integer
        If Me.Columns(ColumnName) = False Then Throw New ArgumentException("column doesn't exist: " & ColumnName)
        Return Me.GetRowIndex(key, Me.Columns.Column(ColumnName).m_Index)
    End Function



    ''' <summary>
    ''' Same name check as GetRowIndex, but the search runs in base order.
    ''' </summary>
    Public Function GetBaseRowIndex(ByVal key As Object, ByVal ColumnName As String) As Integer
        If Me.Columns(ColumnName) = False Then Throw New ArgumentException("column doesn't exist: " & ColumnName)
        Return Me.GetBaseRowIndex(key, Me.Columns.Column(ColumnName).m_Index)
    End Function


    ''' <summary>
    ''' Returns the visible position of the first visible row whose value equals key, scanning in
    ''' sort order, or -1 if there is none. An out-of-range column, a missing sort order or zero
    ''' rows give -1. The key is converted with CType to the column type. An overflow gives -1, e.g.
    ''' 300 for a byte column. Other conversion failures, such as a non-numeric string for a numeric
    ''' column, propagate.
    ''' </summary>
    Public Function GetRowIndex(ByVal key As Object, ByVal ColumnIndex As Integer) As Integer
        Dim si() As Integer
        If ColumnIndex < 0 OrElse ColumnIndex >= m_T.ColumnCount Then Return -1
        si = Me.m_T.SortOrder
        If si Is Nothing Then Return -1
        If Me.m_T.RowCount <= 0 Then Return -1
        Try
            With Me.m_T.Columns(ColumnIndex)
                Select Case .DataType
                    Case DataTypeEnum.tString, DataTypeEnum.tString
                        Dim str As String = CType(key, String)
                        Dim strings() As String
                        strings = .Storage.Strings
                        For i As Integer = 0 To Me.m_T.RowCount - 1
                            ' Because of text comparison mode, "ABC" matches a stored "abc" here.
                            If str = strings(si(i)) Then Return i
                        Next
                    Case DataTypeEnum.tLong
                        Dim l As Long = CType(key, Long)
                        Dim longs() As Long
                        longs = .Storage.Longs
                        For i As Integer = 0 To Me.m_T.RowCount - 1
                            If l = longs(si(i)) Then Return i
                        Next
                    Case DataTypeEnum.tInteger
                        Dim l As Integer = CType(key, Integer)
                        Dim integers() As Integer
                        integers = .Storage.Integers
                        For i As Integer = 0 To Me.m_T.RowCount - 1
                            If l = integers(si(i)) Then Return i
                        Next
                    Case DataTypeEnum.tShort
                        Dim l As Short = CType(key, Short)
                        Dim shorts() As Short
                        shorts = .Storage.Shorts
                        For i As Integer = 0 To Me.m_T.RowCount - 1
                            If l = shorts(si(i)) Then Return i
                        Next
                    Case DataTypeEnum.tByte
                        Dim l As Byte = CType(key, Byte)
                        Dim bytes() As Byte
                        bytes = .Storage.Bytes
                        For i As Integer = 0 To Me.m_T.RowCount - 1
                            If l = bytes(si(i)) Then Return i
                        Next
                    Case DataTypeEnum.tBoolean
                        Dim l As Boolean = CType(key, Boolean)
                        Dim booleans() As Boolean
                        booleans = .Storage.Booleans
                        For i As Integer = 0 To Me.m_T.RowCount - 1
                            If l = booleans(si(i)) Then Return i
                        Next
                    Case DataTypeEnum.tDouble
                        Dim l As Double = CType(key, Double)
                        Dim doubles() As Double
                        doubles = .Storage.Doubles
                        For i As Integer = 0 To Me.m_T.RowCount - 1
                            If l = doubles(si(i)) Then Return i
                        Next
                    Case DataTypeEnum.tDecimal
                        Dim l As Decimal = CType(key, Decimal)
                        Dim decimals() As Decimal
                        decimals = .Storage.Decimals
                        For i As Integer = 0 To Me.m_T.RowCount - 1
                            If l = decimals(si(i)) Then Return i
                        Next
                    Case DataTypeEnum.tDate
                        Dim l As Date = CType(key, Date)
                        Dim dates() As Date
                        dates = .Storage.Dates
                        For i As Integer = 0 To Me.m_T.RowCount - 1
                            If l = dates(si(i)) Then Return i
                        Next
                    ' Binary and unknown column types cannot be searched and throw.
                    Case DataTypeEnum.tByteArray
                        Throw New ArgumentException("Byte array types not allowed")
                    Case Else
                        Throw New ArgumentException("unknown type")
                End Select
            End With
        Catch ex As OverflowException
            Return -1
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Searches the storage array directly in base order with Array.IndexOf, limited to
    ''' BaseRowCount because the arrays may be longer than the rows in use. Returns a base row index
    ''' or -1. Unlike GetRowIndex, the column index is not range-checked and overflow is the only
    ''' conversion error turned into -1.
    ''' </summary>
    Public Function GetBaseRowIndex(ByVal key As Object, ByVal ColumnIndex As Integer) As Integer
        With Me.m_T.Columns(ColumnIndex)
            Try
                Select Case .DataType
                    Case DataTypeEnum.tString, DataTypeEnum.tString
                        ' Array.IndexOf uses default string equality, which is case-sensitive,
                        ' unlike the text-mode comparison in GetRowIndex.
                        Return Array.IndexOf(Of String)(.Storage.Strings, CType(key, String), 0, Me.m_T.BaseRowCount)
                    Case DataTypeEnum.tLong
                        Return Array.IndexOf(Of Long)(.Storage.Longs, CType(key, Long), 0, Me.m_T.BaseRowCount)
                    Case DataTypeEnum.tInteger
                        Return Array.IndexOf(Of Integer)(.Storage.Integers, CType(key, Integer), 0, Me.m_T.BaseRowCount)
                    Case DataTypeEnum.tShort
                        Return Array.IndexOf(Of Short)(.Storage.Shorts, CType(key, Short), 0, Me.m_T.BaseRowCount)
                    Case DataTypeEnum.tByte
                        Return Array.IndexOf(Of Byte)(.Storage.Bytes, CType(key, Byte), 0, Me.m_T.BaseRowCount)
                    Case DataTypeEnum.tBoolean
                        Return Array.IndexOf(Of Boolean)(.Storage.Booleans, CType(key, Boolean), 0, Me.m_T.BaseRowCount)
                    Case DataTypeEnum.tDouble
                        Return Array.IndexOf(Of Double)(.Storage.Doubles, CType(key, Double), 0, Me.m_T.BaseRowCount)
                    Case DataTypeEnum.tDecimal
                        Return Array.IndexOf(Of Decimal)(.Storage.Decimals, CType(key, Decimal), 0, Me.m_T.BaseRowCount)
                    Case DataTypeEnum.tDate
                        Return Array.IndexOf(Of Date)(.Storage.Dates, CType(key, Date), 0, Me.m_T.BaseRowCount)
                    Case DataTypeEnum.tByteArray
                        Throw New ArgumentException("Byte array types not allowed")
                    Case Else
                        Throw New ArgumentException("unknown type")
                End Select
            Catch ex As OverflowException
                Return -1
            End Try
        End With
    End Function

    ''' <summary>
    ''' Creates the target column as a string column when it is missing, then has Translator fill it
    ''' for visible rows 0 to RowCount-1 from the id and BOID columns. Empty column names return at
    ''' once. Any error, including an unknown id or BOID column, is swallowed, so the call may
    ''' silently do nothing.
    ''' </summary>
    Public Sub FullTranslate(ByVal Portal As Portal, ByVal IDColumn As String, ByVal BOIDColumn As String, ByVal TargetColumn As String, Optional ByVal Format As String = "Medium")
        Try
            If IDColumn = "" OrElse BOIDColumn = "" OrElse TargetColumn = "" Then Exit Sub


            Dim C As Integer
            If Me.Columns(TargetColumn) = False Then
                C = Me.Columns.Add(TargetColumn, DataTypeEnum.tString).Index
            Else
                C = Me.Columns.Column(TargetColumn).Index
            End If
            Dim CID As Integer, CBOID As Integer
            CID = Me.Columns.Column(IDColumn).Index
            CBOID = Me.Columns.Column(BOIDColumn).Index

            Translator.FullTranslate(Portal, Me.m_T.Columns, C, CID, CBOID, 0, Me.RowCount - 1, Format)


        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Second phase of batched label lookup. For each format queued by AddFullTranslateItem, it
    ''' asks the text service for all queued ids in one call and caches the labels by id. It then
    ''' empties the queue and retranslates translated columns, after the cache is filled. Nothing
    ''' happens when the queue is empty or Nothing.
    ''' </summary>
    Public Sub DoFullTranslation()
        Dim enum1 As IDictionaryEnumerator
        Dim de As DictionaryEntry
        If Me.m_fulltranslate IsNot Nothing AndAlso Me.m_fulltranslate.Count > 0 Then
            If Me.m_fulltranslateResolved Is Nothing Then Me.m_fulltranslateResolved = New Hashtable
            enum1 = Me.m_fulltranslate.GetEnumerator
            While enum1.MoveNext
                de = CType(enum1.Current, DictionaryEntry)
                Dim cf As ItemCacheFormat = ItemCacheFormatHelper.GetItemCacheFormat(CStr(de.Key))
                Dim idList As IEnumerable(Of Long) = (CType(de.Value, ArrayList)).Cast(Of Long)()
                Dim idLabelMap As IDictionary(Of Long, String) = Me.BusinessItemTextService.GetItemsText(idList, cf)
                For Each kvp In idLabelMap
                    ' The first label cached for an id wins. Because the cache is keyed by id
                    ' alone, a later result for the same id under another format is ignored.
                    If Not Me.m_fulltranslateResolved.ContainsKey(kvp.Key) Then
                        ' A label equal to the id's own digits, e.g. 250000 returned as "250000",
                        ' is cached as an empty string.
                        If kvp.Key.ToString = kvp.Value Then
                            Me.m_fulltranslateResolved(kvp.Key) = ""
                        Else
                            Me.m_fulltranslateResolved(kvp.Key) = kvp.Value
                        End If
                    End If
                Next
            End While
            Me.m_fulltranslate.Clear()
            Me.RetranslateColumns()
        End If

    End Sub

    ''' <summary>
    ''' First phase of batched label lookup. Returns the cached label if the id is already resolved;
    ''' otherwise it queues the id under its format and returns "" for now. Ids from -100000 through
    ''' 99999 always return "" and are never queued. Example: (250000, "SHORT") is queued under
    ''' "short" and returns ""; after DoFullTranslation the same call returns the cached label.
    ''' </summary>
    Public Function AddFullTranslateItem(ByVal id As Long, ByVal format As String) As String
        If id >= -100000 AndAlso id < 100000 Then Return ""
        If Me.m_fulltranslateResolved IsNot Nothing AndAlso Me.m_fulltranslateResolved.ContainsKey(id) Then Return CStr(Me.m_fulltranslateResolved(id))

        ' Nothing stays Nothing, which the string comparisons below treat as an empty string, so
        ' it falls through to "medium".
        Dim frmt As String = If(format Is Nothing, Nothing, format.ToLower(System.Globalization.CultureInfo.InvariantCulture))
        ' Any format other than the four known names becomes "medium".
        If frmt <> "short" AndAlso frmt <> "medium" AndAlso frmt <> "long" AndAlso frmt <> "picturename" Then frmt = "medium"

        If Me.m_fulltranslate Is Nothing Then Me.m_fulltranslate = New Hashtable
        If Me.m_fulltranslate.ContainsKey(frmt) = False Then
            Me.m_fulltranslate(frmt) = New ArrayList
        End If
        ' Repeated calls for the same unresolved id add it again, so the list sent to the service
        ' can contain repeats.
        CType(Me.m_fulltranslate(frmt), ArrayList).Add(id)
        Return ""
    End Function

    ''' <summary>
    ''' Deletes only the first base row, searching in base order, whose value in Column equals
    ''' Value. An unknown column throws. An overflow while converting Value is swallowed and nothing
    ''' is deleted. Other conversion errors propagate.
    ''' </summary>
    Public Sub DeleteByValue(ByVal Value As Object, ByVal Column As String)
        If Me.m_Columns(Column) = False Then Throw New Exception("unknown column: " & Column)
        Dim c As Integer
        Dim r As Boolean
        c = Me.m_Columns.Column(Column).Index
        Try
            For i As Integer = 0 To Me.m_T.BaseRowCount - 1
                r = False
                Select Case Me.m_T.Columns(c).DataType
                    Case DataTypeEnum.tBoolean
                        r = Me.m_T.Columns(c).Storage.Booleans(i) = CType(Value, Boolean)
                    Case DataTypeEnum.tByte
                        r = Me.m_T.Columns(c).Storage.Bytes(i) = CType(Value, Byte)
                    Case DataTypeEnum.tByteArray
                        Dim a(), b() As Byte
                        a = CType(Value, Byte())
                        b = CType(Me.m_T.Columns(c).Storage.ByteArrays(i), Byte())
                        ' Byte arrays match only when the lengths are equal and every byte is
                        ' equal. A stored Nothing never matches.
                        If b IsNot Nothing AndAlso a.Length = b.Length Then
                            r = True
                            For j As Integer = 0 To a.GetUpperBound(0)
                                If a(j) <> b(j) Then
                                    r = False
                                    Exit For
                                End If
                            Next
                        Else
                            r = False
                        End If
                    Case DataTypeEnum.tDate
                        r = Me.m_T.Columns(c).Storage.Dates(i) = CType(Value, Date)
                    Case DataTypeEnum.tDecimal
                        r = Me.m_T.Columns(c).Storage.Decimals(i) = CType(Value, Decimal)
                    Case DataTypeEnum.tDouble
                        r = Me.m_T.Columns(c).Storage.Doubles(i) = CType(Value, Double)
                    Case DataTypeEnum.tInteger
                        r = Me.m_T.Columns(c).Storage.Integers(i) = CType(Value, Integer)
                    Case DataTypeEnum.tLong
                        r = Me.m_T.Columns(c).Storage.Longs(i) = CType(Value, Long)
                    Case DataTypeEnum.tShort
                        r = Me.m_T.Columns(c).Storage.Shorts(i) = CType(Value, Short)
                    Case DataTypeEnum.tString, DataTypeEnum.tString
                        ' Case-insensitive because of text comparison mode.
                        r = Me.m_T.Columns(c).Storage.Strings(i) = CType(Value, String)
                    Case Else
                End Select
                If r Then
                    ' Cached indexes map keys to base row numbers, so they are dropped before this
                    ' base row is removed.
                    Me.ClearIndex()
                    Me.m_T.RemoveRow(i)
                    Exit For
                End If
            Next
        Catch ex As OverflowException
        End Try

    End Sub

    ''' <summary>
    ''' Copies visible row TableRowIndex of Table into base row RowIndex of this table, matching
    ''' columns by name. Columns present in only one of the two tables are left untouched. Both row
    ''' indexes are range-checked before anything changes.
    ''' </summary>
    Friend Sub UpdateByItemID(ByVal ItemID As Long, ByVal RowIndex As Integer, ByVal Table As Table, ByVal TableRowIndex As Integer)
        Dim ColIndex As Integer
        Dim cols As Columns = Table.Columns
        If RowIndex < 0 OrElse RowIndex >= Me.m_T.BaseRowCount Then Throw New ArgumentException("Invalid RowIndex")
        If TableRowIndex < 0 OrElse TableRowIndex >= Table.RowCount Then Throw New ArgumentException("Invalid RowIndex")
        Dim mki As MultiKeyIndex
        ' Every index is updated, not only those of one column, because any column of the row may
        ' change here. Entries are removed under the old values before copying.
        For Each mki In Me.m_ColumnIndexHT.Values
            mki.Remove(IndexKey(RowIndex, mki.ColIxs))
        Next

        With Me.m_T
            Dim exists As Boolean
            Dim ci1, ci2 As Integer
            For ColIndex = 0 To cols.Count - 1

                exists = False
                ci2 = 0
                For ci1 = 0 To .ColumnCount - 1
                    ' The names are compared in text mode, so matching ignores case. The first
                    ' column with that name wins.
                    If .Columns(ci1).Name = cols.Column(ColIndex).Name Then
                        exists = True
                        ci2 = ci1
                        Exit For
                    End If
                Next


                If exists Then
                    With .Columns(ci2)
                        Select Case .DataType
                            Case DataTypeEnum.tString, DataTypeEnum.tString


                                ' Failed conversions fall back to defaults: "" for strings, 0 for
                                ' numbers, True for booleans, an empty array for binary, and
                                ' Date.MinValue for anything IsDate rejects.
                                Try
                                    .Storage.Strings(RowIndex) = CType(Table.GetValue(TableRowIndex, cols.Column(ColIndex).m_Index), String)
                                Catch ex As Exception
                                    .Storage.Strings(RowIndex) = ""
                                End Try
                            Case DataTypeEnum.tLong

                                Try
                                    .Storage.Longs(RowIndex) = CType(Table.GetValue(TableRowIndex, cols.Column(ColIndex).m_Index), Long)
                                Catch ex As Exception
                                    .Storage.Longs(RowIndex) = 0
                                End Try
                            Case DataTypeEnum.tInteger

                                Try
                                    .Storage.Integers(RowIndex) = CType(Table.GetValue(TableRowIndex, cols.Column(ColIndex).m_Index), Integer)
                                Catch ex As Exception
                                    .Storage.Integers(RowIndex) = 0
                                End Try
                            Case DataTypeEnum.tShort

                                Try
                                    .Storage.Shorts(RowIndex) = CType(Table.GetValue(TableRowIndex, cols.Column(ColIndex).m_Index), Short)
                                Catch ex As Exception
                                    .Storage.Shorts(RowIndex) = 0
                                End Try
                            Case DataTypeEnum.tByte

                                Try
                                    .Storage.Bytes(RowIndex) = CType(Table.GetValue(TableRowIndex, cols.Column(ColIndex).m_Index), Byte)
                                Catch ex As Exception
                                    .Storage.Bytes(RowIndex) = 0
                                End Try
                            Case DataTypeEnum.tBoolean
                                Try
                                    .Storage.Booleans(RowIndex) = CType(Table.GetValue(TableRowIndex, cols.Column(ColIndex).m_Index), Boolean)
                                Catch ex As Exception
                                    .Storage.Booleans(RowIndex) = True
                                End Try
                            Case DataTypeEnum.tDouble

                                Try
                                    .Storage.Doubles(RowIndex) = CType(Table.GetValue(TableRowIndex, cols.Column(ColIndex).m_Index), Double)
                                Catch ex As Exception
                                    .Storage.Doubles(RowIndex) = 0.0
                                End Try
                            Case DataTypeEnum.tDecimal

                                Try
                                    .Storage.Decimals(RowIndex) = CType(Table.GetValue(TableRowIndex, cols.Column(ColIndex).m_Index), Decimal)
                                Catch ex As Exception
                                    .Storage.Decimals(RowIndex) = 0
                                End Try
                            Case DataTypeEnum.tDate

                                If IsDate(Table.GetValue(TableRowIndex, cols.Column(ColIndex).m_Index)) Then
                                    .Storage.Dates(RowIndex) = CType(Table.GetValue(TableRowIndex, cols.Column(ColIndex).m_Index), Date)
                                Else
                                    .Storage.Dates(RowIndex) = Date.MinValue
                                End If
                            Case DataTypeEnum.tByteArray

                                Try
                                    .Storage.ByteArrays(RowIndex) = CType(Table.GetValue(TableRowIndex, cols.Column(ColIndex).m_Index), Byte())
                                Catch ex As Exception
                                    Dim x() As Byte = {}
                                    .Storage.ByteArrays(RowIndex) = x
                                End Try
                            Case Else
                        End Select
                        ' Only this one row of each child column is retranslated.
                        If .ChildCount > 0 Then
                            For i As Integer = 0 To .ChildCount - 1
                                Me.m_T.TranslateColumn(.Children(i), RowIndex, RowIndex, Me)
                            Next
                        End If
                        If Me.m_RaiseValueChanged Then
                            ' The event carries the base row index and this table's column index.
                            RaiseEvent Changed(RowIndex, ci2)
                        End If
                    End With

                End If
            Next
        End With
        ' The row is put back into every index under its new values.
        For Each mki In Me.m_ColumnIndexHT.Values
            mki(Me.IndexKey(RowIndex, mki.ColIxs)) = RowIndex
        Next
    End Sub

    ''' <summary>
    ''' Returns a cached multi-key index over the named columns, building it on first request. The
    ''' cache id is the names joined with ";" in lower case, e.g. ("ItemID","Lang") becomes
    ''' "itemid;lang". Case does not matter but order does, so ("Lang","ItemID") builds a separate
    ''' index. A new index is registered under each of its columns so that later writes keep it
    ''' current.
    ''' </summary>
    Public Function GetMultiKeyIndex(ByVal ParamArray ColumnNames() As String) As MultiKeyIndex
        Dim indexId As String = Join(ColumnNames, ";").ToLower(System.Globalization.CultureInfo.InvariantCulture)
        Dim mki As MultiKeyIndex = CType(Me.m_ColumnIndexHT(indexId), MultiKeyIndex)
        Dim i, j As Integer
        If mki Is Nothing Then
            j = ColumnNames.GetUpperBound(0)
            Dim cols(j) As Integer
            For i = 0 To j
                cols(i) = Me.Columns.Column(ColumnNames(i)).Index
            Next
            mki = New MultiKeyIndex(Me, cols, Me.BaseRowCount)
            Me.m_ColumnIndexHT(indexId) = mki
            'register the index for each column
            Dim cl As ArrayList
            ' The usage map lets SetValue and SetBaseRowValue find only the indexes touching the
            ' column they write.
            For i = 0 To j
                cl = CType(Me.m_ColumnUsageHT(cols(i)), ArrayList)
                If cl Is Nothing Then
                    cl = New ArrayList
                    Me.m_ColumnUsageHT(cols(i)) = cl
                End If
                cl.Add(mki)
            Next

            ' Keys come from GetBaseRowValueInternal, so building the index never starts
            ' translators. Entries map to base row numbers whatever the current sort.
            For r As Integer = 0 To Me.BaseRowCount - 1
                Dim key(j) As Object
                For i = 0 To j
                    key(i) = Me.GetBaseRowValueInternal(r, cols(i))
                Next
                mki(key) = r
            Next
        End If
        Return mki
    End Function


    ''' <summary>
    ''' Builds the key for a base row: its values in the index's columns, in the index's column
    ''' order.
    ''' </summary>
    Private Function IndexKey(ByVal BaseRowIndex As Integer, ByVal colixs() As Integer) As Object()
        Dim j As Integer = colixs.GetUpperBound(0)
        Dim key(j) As Object
        For i As Integer = 0 To j
            key(i) = Me.GetBaseRowValueInternal(BaseRowIndex, colixs(i))
        Next
        Return key
    End Function

    ''' <summary>
    ''' Drops every multi-key index and the usage map, and resets the reverse sort. An index
    ''' returned earlier by GetMultiKeyIndex is no longer updated by later writes, so it has to be
    ''' requested again.
    ''' </summary>
    Public Sub ClearIndex()
        Me.m_ColumnIndexHT.Clear()
        Me.m_ColumnUsageHT.Clear()
        Me.m_ReverseSort = Nothing
    End Sub

    ''' <summary>
    ''' Returns Nothing when no index uses the column.
    ''' </summary>
    Friend Function IndexGetColumnUsage(ByVal ColumnIndex As Integer) As ArrayList
        Return CType(Me.m_ColumnUsageHT(ColumnIndex), ArrayList)
    End Function
    Public Function ExtractStreamColumns() As Table
        Return Me.ExtractStreamColumns(Nothing)
    End Function
    ''' <summary>
    ''' Builds a new flat table with one row per base row, in base order. Binary columns named
    ''' "stream_..." or "itempropertystream_values", in any case, are unpacked: each cell holds a
    ''' nested one-row table whose columns become columns here. All other columns are copied. With
    ''' tbDef, its PropertyName and Datatype rows predefine the columns, and only those receive
    ''' stream values.
    ''' </summary>
    Public Function ExtractStreamColumns(ByVal tbDef As Table) As Table
        Dim tbRet As New Table
        Dim i As Integer

        tbRet.m_IsExtractedStreamTable = True
        ' Rows are allocated before any column exists, so every column added afterwards covers all
        ' base rows.
        tbRet.Rows.Add(Me.m_T.BaseRowCount)
        If tbDef IsNot Nothing Then
            For i = 0 To tbDef.RowCount - 1
                Dim colName As String = CType(tbDef.GetValue(i, "PropertyName"), String)
                Dim dtype As DataTypeEnum = OblaTec.BW2Browser.BusinessObjects.BusinessItem.DatatypeFromPropertyType(CType(tbDef.GetValue(i, "Datatype"), BusinessProperty.BusinessPropertyDataTypeEnum))
                tbRet.Columns.Add(colName, dtype)
            Next
        End If
        For i = 0 To Me.m_T.ColumnCount - 1
            Try
                If (Me.m_T.Columns(i).Name.StartsWith("stream_", System.StringComparison.InvariantCultureIgnoreCase) OrElse String.Equals(Me.m_T.Columns(i).Name, "itempropertystream_values", StringComparison.InvariantCultureIgnoreCase)) Then
                    If Me.m_T.Columns(i).DataType = DataTypeEnum.tByteArray Then
                        ' Passing whether tbDef was given makes extraction strict: only the
                        ' predefined columns are filled.
                        ExtractStreamColumn(tbRet, i, (tbDef IsNot Nothing))
                    ElseIf tbRet.Columns(Me.m_T.Columns(i).Name) = False Then
                        Me.AddNormalColumn(tbRet, i)
                    End If
                Else
                    Me.AddNormalColumn(tbRet, i)
                End If
            Catch ex As Exception When ex.Message = "a column with this name already exists !"
                'NOP
                'sometimes we do not want streams with different column names ie ItemPropertyXYZ in the same table
            End Try
        Next
        Return tbRet
    End Function

    ''' <summary>
    ''' Adds a column with the same name, type and IDColumn to tb and copies the whole storage array
    ''' at the source array's length. tb therefore holds the source values in base row order,
    ''' including any slots beyond the rows in use.
    ''' </summary>
    Private Sub AddNormalColumn(ByVal tb As Table, ByVal Index As Integer)
        Dim cindex As Integer
        tb.Columns.Add(Me.m_T.Columns(Index).Name, Me.m_T.Columns(Index).DataType)
        cindex = tb.Columns.Column(Me.m_T.Columns(Index).Name).Index
        tb.m_T.Columns(cindex).IDColumn = Me.m_T.Columns(Index).IDColumn
        Select Case Me.m_T.Columns(Index).DataType
            Case DataTypeEnum.tBoolean
                tb.m_T.Columns(cindex).Storage.Booleans = New Boolean(Me.m_T.Columns(Index).Storage.Booleans.GetUpperBound(0)) {}
                Array.Copy(Me.m_T.Columns(Index).Storage.Booleans, tb.m_T.Columns(cindex).Storage.Booleans, Me.m_T.Columns(Index).Storage.Booleans.Length)
            Case DataTypeEnum.tByte
                tb.m_T.Columns(cindex).Storage.Bytes = New Byte(Me.m_T.Columns(Index).Storage.Bytes.GetUpperBound(0)) {}
                Array.Copy(Me.m_T.Columns(Index).Storage.Bytes, tb.m_T.Columns(cindex).Storage.Bytes, Me.m_T.Columns(Index).Storage.Bytes.Length)
            Case DataTypeEnum.tByteArray
                tb.m_T.Columns(cindex).Storage.ByteArrays = New Object(Me.m_T.Columns(Index).Storage.ByteArrays.GetUpperBound(0)) {}
                Array.Copy(Me.m_T.Columns(Index).Storage.ByteArrays, tb.m_T.Columns(cindex).Storage.ByteArrays, Me.m_T.Columns(Index).Storage.ByteArrays.Length)
            Case DataTypeEnum.tDate
                tb.m_T.Columns(cindex).Storage.Dates = New Date(Me.m_T.Columns(Index).Storage.Dates.GetUpperBound(0)) {}
                Array.Copy(Me.m_T.Columns(Index).Storage.Dates, tb.m_T.Columns(cindex).Storage.Dates, Me.m_T.Columns(Index).Storage.Dates.Length)
            Case DataTypeEnum.tDecimal
                tb.m_T.Columns(cindex).Storage.Decimals = New Decimal(Me.m_T.Columns(Index).Storage.Decimals.GetUpperBound(0)) {}
                Array.Copy(Me.m_T.Columns(Index).Storage.Decimals, tb.m_T.Columns(cindex).Storage.Decimals, Me.m_T.Columns(Index).Storage.Decimals.Length)
            Case DataTypeEnum.tDouble
                tb.m_T.Columns(cindex).Storage.Doubles = New Double(Me.m_T.Columns(Index).Storage.Doubles.GetUpperBound(0)) {}
                Array.Copy(Me.m_T.Columns(Index).Storage.Doubles, tb.m_T.Columns(cindex).Storage.Doubles, Me.m_T.Columns(Index).Storage.Doubles.Length)
            Case DataTypeEnum.tInteger
                tb.m_T.Columns(cindex).Storage.Integers = New Integer(Me.m_T.Columns(Index).Storage.Integers.GetUpperBound(0)) {}
                Array.Copy(Me.m_T.Columns(Index).Storage.Integers, tb.m_T.Columns(cindex).Storage.Integers, Me.m_T.Columns(Index).Storage.Integers.Length)
            Case DataTypeEnum.tLong
                tb.m_T.Columns(cindex).Storage.Longs = New Long(Me.m_T.Columns(Index).Storage.Longs.GetUpperBound(0)) {}
                Array.Copy(Me.m_T.Columns(Index).Storage.Longs, tb.m_T.Columns(cindex).Storage.Longs, Me.m_T.Columns(Index).Storage.Longs.Length)
            Case DataTypeEnum.tShort
                tb.m_T.Columns(cindex).Storage.Shorts = New Short(Me.m_T.Columns(Index).Storage.Shorts.GetUpperBound(0)) {}
                Array.Copy(Me.m_T.Columns(Index).Storage.Shorts, tb.m_T.Columns(cindex).Storage.Shorts, Me.m_T.Columns(Index).Storage.Shorts.Length)
            Case DataTypeEnum.tString, DataTypeEnum.tString
                tb.m_T.Columns(cindex).Storage.Strings = New String(Me.m_T.Columns(Index).Storage.Strings.GetUpperBound(0)) {}
                Array.Copy(Me.m_T.Columns(Index).Storage.Strings, tb.m_T.Columns(cindex).Storage.Strings, Me.m_T.Columns(Index).Storage.Strings.Length)
            Case Else
        End Select

    End Sub

    ''' <summary>
    ''' For each base row j, parses the binary cell as a nested table after skipping the four-byte
    ''' prefix that GetStreamRowBytes writes. Nothing or empty cells are skipped, and a nested table
    ''' with any row count other than one is ignored. Values go into row j of tb. With NameStrict,
    ''' only columns tb already has are filled; otherwise missing columns are added with the nested
    ''' column's type and IDColumn and flagged as extracted stream.
    ''' </summary>
    Private Sub ExtractStreamColumn(ByVal tb As Table, ByVal Index As Integer, ByVal NameStrict As Boolean)
        Dim tbStr As Table
        Dim bits() As Byte
        Dim j As Integer
        Dim k As Integer
        Dim cnt As Integer = 0

        For j = 0 To Me.m_T.BaseRowCount - 1
            bits = CType(Me.m_T.Columns(Index).Storage.ByteArrays(j), Byte())
            If bits IsNot Nothing AndAlso bits.Length > 0 Then
                tbStr = New Table
                Dim ms As New System.IO.MemoryStream(bits)
                Dim br As New System.IO.BinaryReader(ms)
                br.ReadInt32()
                ' A malformed cell throws here and aborts ExtractStreamColumns, since that method
                ' catches only the duplicate-name message.
                tbStr.CreateFromBinaryReader(br)
                br.Close()
                ms.Close()
                If tbStr.RowCount = 1 Then
                    For k = 0 To tbStr.Columns.Count - 1
                        If NameStrict Then
                            If tb.Columns(tbStr.Columns.Column(k).Name) Then
                                tb.SetValue(j, tbStr.Columns.Column(k).Name, tbStr.GetValue(0, k))
                            End If
                        Else
                            'taking the datatype from the stream to extract, could be less safe but gives flexibility when no tabledef is provided
                            If tb.Columns(tbStr.Columns.Column(k).Name) = False Then
                                tb.Columns.Add(tbStr.Columns.Column(k).Name, tbStr.Columns.Column(k).DataType)
                                tb.m_T.Columns(tb.Columns.Column(tbStr.Columns.Column(k).Name).Index).IDColumn = tbStr.Columns.Column(k).IDColumn
                                tb.m_T.Columns(tb.Columns.Column(tbStr.Columns.Column(k).Name).Index).IsExtractedStream = True
                            End If
                            tb.SetValue(j, tbStr.Columns.Column(k).Name, tbStr.GetValue(0, k))
                        End If
                    Next
                    cnt += 1
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Rebuilds the name-to-Column lookup from the structure's columns, recording each column's
    ''' position. If a name occurs twice, the later column replaces the earlier one in the lookup.
    ''' </summary>
    Private Sub AddCols()
        Dim col As Column
        Me.m_Columns.m_HT.Clear()
        For i As Integer = 0 To Me.m_T.ColumnCount - 1
            col = New Column(Me.m_Columns)
            col.m_Index = i
            col.m_Name = Me.m_T.Columns(i).Name
            If Me.m_Columns.m_HT.ContainsKey(col.m_Name) Then
                Me.m_Columns.m_HT(col.m_Name) = col
            Else
                Me.m_Columns.m_HT.Add(col.m_Name, col)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Resets the reverse sort and re-sorts. If sorting moved the current row index,
    ''' CurrentRowIndexChanged is raised with the new and old values.
    ''' </summary>
    Friend Sub Sort()
        Dim old As Integer
        old = Me.m_T.CurrentRowIndex
        Me.m_ReverseSort = Nothing
        Me.m_T.DoSorting()
        If Me.m_T.CurrentRowIndex <> old Then
            RaiseEvent CurrentRowIndexChanged(Me.m_T.CurrentRowIndex, old)
        End If
    End Sub


    ''' <summary>
    ''' Copies through a serialization round trip, so the copy carries only what the binary layout
    ''' holds. It has no event handlers, no multi-key indexes, no queued or resolved labels,
    ''' RaiseValueChanged is False and IsExtractedStreamTable is False.
    ''' </summary>
    Public Function Clone() As Table
        Dim b() As Byte = Me.GetBytes
        Dim t As New Table
        t.SetBytes(b)
        Return t
    End Function

    ''' <summary>
    ''' Returns a table with the same columns but no rows. Each column in the cloned array has its
    ''' storage capacity set to zero, then the name lookup is rebuilt for the new table.
    ''' </summary>
    Public Function GetTableDefinition() As Table
        Dim t As New Table
        t.m_T.Columns = CType(Me.m_T.Columns.Clone, ColumnStructure())
        t.m_T.ColumnCount = Me.Columns.Count

        For i As Integer = 0 To t.m_T.ColumnCount - 1
            t.m_T.Columns(i).SetCapacity(0)
        Next
        t.AddCols()
        Return t
    End Function
    ''' <summary>
    ''' Turns selected columns into rows. Example: source rows named "Jan" and "Feb" in
    ''' ColumnNamesColumn, with ColumnsToTranspose holding Qty mapped to "Quantity". The result has
    ''' columns [ColumnNamesColumn, Jan, Feb] and one row: "Quantity", Qty of Jan, Qty of Feb.
    ''' Output rows follow the source column order.
    ''' </summary>
    Public Function Transpose(ByVal ColumnNamesColumn As String, ByVal ColumnsToTranspose As Hashtable) As Table
        Dim t As New Table
        Dim h As New Hashtable
        t.Columns.Add(ColumnNamesColumn, DataTypeEnum.tString)
        Dim c_ct_i As String
        For i As Integer = 0 To Me.Rows.Count - 1
            c_ct_i = CType(Me.GetValue(i, ColumnNamesColumn), String)
            ' Each new column takes the data type of ColumnNamesColumn, so transposed values are
            ' converted to that type by SetValue, with its fallbacks on failure.
            t.Columns.Add(c_ct_i, Me.Columns.Column(ColumnNamesColumn).DataType)
            ' A name repeated among the rows makes Hashtable.Add throw.
            h.Add(c_ct_i, i)
        Next
        Dim j As Integer = 0
        For i As Integer = 0 To Me.Columns.Count - 1
            Dim c As Column = Me.Columns.Column(i)
            If ColumnsToTranspose.ContainsKey(c.Name) Then
                t.Rows.Add(1)
                t.SetValue(j, 0, CType(ColumnsToTranspose(c.Name), String))
                For k As Integer = 1 To t.Columns.Count - 1
                    t.SetValue(j, k, Me.GetValue(CType(h(t.Columns.Column(k).Name), Integer), c.Name))
                Next
                j += 1
            End If
        Next
        Return t
    End Function
    ''' <summary>
    ''' Copies the visible rows into a DataTable, mapping each column type to its .NET type. A name
    ''' already present in the DataTable is not added again. With isDefaultDateTime, dates equal to
    ''' Date.MinValue become DBNull.
    ''' </summary>
    Public Function GetDataTable(Optional ByVal TableName As String = "", Optional ByVal isDefaultDateTime As Boolean = False) As System.Data.DataTable

        Dim cl As Column
        Dim dt As System.Data.DataTable
        Dim dr As System.Data.DataRow
        Dim val As Object
        dt = New System.Data.DataTable
        If TableName <> "" Then dt.TableName = TableName
        For i As Integer = 0 To Me.Columns.Count - 1
            cl = Me.Columns.Column(i)
            If dt.Columns.Contains(cl.Name) = False Then
                Dim colType As System.Type = Nothing
                Select Case cl.DataType
                    Case DataTypeEnum.tBoolean
                        colType = GetType(Boolean)
                    Case DataTypeEnum.tByte
                        colType = GetType(Byte)
                    Case DataTypeEnum.tByteArray
                        colType = GetType(Byte())
                    Case DataTypeEnum.tDate
                        colType = GetType(Date)
                    Case DataTypeEnum.tDecimal
                        colType = GetType(Decimal)
                    Case DataTypeEnum.tDouble
                        colType = GetType(Double)
                    Case DataTypeEnum.tInteger
                        colType = GetType(Integer)
                    Case DataTypeEnum.tLong
                        colType = GetType(Long)
                    Case DataTypeEnum.tShort
                        colType = GetType(Short)
                    Case DataTypeEnum.tString
                        colType = GetType(String)
                    Case DataTypeEnum.tString
                        colType = GetType(String)
                    Case Else
                End Select
                dt.Columns.Add(cl.Name, colType)
            End If
        Next
        For i As Integer = 0 To Me.Rows.Count - 1
            dr = dt.NewRow
            dt.Rows.Add(dr)
            For j As Integer = 0 To dt.Columns.Count - 1
                val = Me.GetValue(i, j)
                If isDefaultDateTime AndAlso TypeOf (val) Is Date AndAlso CType(val, DateTime) = DateTime.MinValue Then
                    val = DBNull.Value
                End If
                dr(j) = val
            Next
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Returns column name to SQL literal for one visible row. Names are compared
    ''' case-insensitively, so a later column with the same name overwrites an earlier one. Binary
    ''' cells give "NULL" for Nothing, a literal for up to 80 bytes, and the marker "0x01" for
    ''' anything longer, e.g. 81 bytes.
    ''' </summary>
    Public Function GetRowValues(ByVal RowIndex As Integer) As System.Collections.IDictionary
        Dim result As New Generic.Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
        Dim byteArray() As Byte
        For i As Integer = 0 To Me.Columns.Count - 1
            If Me.Columns.Column(i).DataType = DataTypeEnum.tByteArray Then
                byteArray = CType(Me.GetValue(RowIndex, i), Byte())
                If byteArray Is Nothing Then
                    result(Me.Columns.Column(i).Name) = "NULL"
                ElseIf byteArray.Length <= 80 Then
                    result(Me.Columns.Column(i).Name) = Me.GetValueSQL(RowIndex, i)
                Else
                    result(Me.Columns.Column(i).Name) = "0x01"
                End If
            Else
                result(Me.Columns.Column(i).Name) = Me.GetValueSQL(RowIndex, i)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Resets to the constructor's empty state and drops indexes. Columns and SortIndexes get new
    ''' objects, while Rows and Filters keep theirs. The resolved label cache is not touched.
    ''' </summary>
    Public Sub Clear()
        m_T = New TableStructure(Me)
        m_Columns = New Columns(Me)
        m_SortIndices = New SortIndexes(Me)
        m_T.Columns = New ColumnStructure() {} 'This was done directly in m_T declaration but its forbidden in vb.net 2005
        m_T.SortFields = New SortkeyStructure() {} 'This was done directly in m_T declaration but its forbidden in vb.net 2005
        m_T.CurrentRowIndex = -1
        Me.ClearIndex()
    End Sub

    ''' <summary>
    ''' Keeps the columns but frees all row storage and sets both row counts to zero.
    ''' CurrentRowIndex is left as it is.
    ''' </summary>
    Public Sub DeleteAllRows()
        For i As Integer = 0 To Me.m_T.ColumnCount - 1
            Me.m_T.Columns(i).SetCapacity(0)
        Next
        Me.m_T.RowCapacity = 0
        Me.m_T.RowCount = 0
        Me.m_T.BaseRowCount = 0
        Me.ClearIndex()
    End Sub

    ''' <summary>
    ''' RowIndex is a visible position and is mapped to its base row before removal. Indexes are
    ''' cleared afterwards.
    ''' </summary>
    Public Sub DeleteRow(ByVal RowIndex As Integer)
        Me.m_T.RemoveRow(Me.m_T.SortOrder(RowIndex))
        Me.ClearIndex()
    End Sub

    Public Sub SetValue(ByVal RowIndex As Integer, ByVal ColumnName As String, ByVal Value As Object)
        If Me.Columns(ColumnName) = False Then
            Throw New ArgumentException("Invalid ColumnName", ColumnName)
        Else
            Me.SetValue(RowIndex, Me.Columns.Column(ColumnName).m_Index, Value)

        End If
    End Sub

    ''' <summary>
    ''' Writes into the base row behind visible row RowIndex. It removes the row from the indexes
    ''' using the old values, converts and stores the value, retranslates children, re-adds the row
    ''' under the new values, then raises Changed if enabled. Examples: "abc" into an integer column
    ''' stores 0, and 300 into a byte column stores 0. The row is not re-sorted here.
    ''' </summary>
    Public Sub SetValue(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer, ByVal Value As Object)

        If RowIndex < 0 OrElse RowIndex >= Me.m_T.RowCount Then Throw New ArgumentException("Invalid RowIndex")
        If ColumnIndex < 0 OrElse ColumnIndex >= Me.m_T.ColumnCount Then Throw New ArgumentException("Invalid ColumnIndex")
        ' Only the indexes that use this column are updated, found through the usage map.
        Dim l As ArrayList = CType(Me.m_ColumnUsageHT(ColumnIndex), ArrayList)
        If l IsNot Nothing Then
            Dim mki As MultiKeyIndex
            For Each mki In l
                mki.Remove(IndexKey(Me.m_T.SortOrder(RowIndex), mki.ColIxs))
            Next
        End If
        With Me.m_T.Columns(ColumnIndex)
            Select Case .DataType
                Case DataTypeEnum.tString, DataTypeEnum.tString

                    Try
                        .Storage.Strings(Me.m_T.SortOrder(RowIndex)) = CType(Value, String)
                    Catch ex As Exception
                        .Storage.Strings(Me.m_T.SortOrder(RowIndex)) = ""
                    End Try
                Case DataTypeEnum.tLong

                    Try
                        .Storage.Longs(Me.m_T.SortOrder(RowIndex)) = CType(Value, Long)
                    Catch ex As Exception
                        .Storage.Longs(Me.m_T.SortOrder(RowIndex)) = 0
                    End Try
                Case DataTypeEnum.tInteger

                    Try
                        .Storage.Integers(Me.m_T.SortOrder(RowIndex)) = CType(Value, Integer)
                    Catch ex As Exception
                        .Storage.Integers(Me.m_T.SortOrder(RowIndex)) = 0
                    End Try
                Case DataTypeEnum.tShort

                    Try
                        .Storage.Shorts(Me.m_T.SortOrder(RowIndex)) = CType(Value, Short)
                    Catch ex As Exception
                        .Storage.Shorts(Me.m_T.SortOrder(RowIndex)) = 0
                    End Try
                Case DataTypeEnum.tByte

                    Try
                        .Storage.Bytes(Me.m_T.SortOrder(RowIndex)) = CType(Value, Byte)
                    Catch ex As Exception
                        .Storage.Bytes(Me.m_T.SortOrder(RowIndex)) = 0
                    End Try
                Case DataTypeEnum.tBoolean

                    Try
                        .Storage.Booleans(Me.m_T.SortOrder(RowIndex)) = CType(Value, Boolean)
                    Catch ex As Exception
                        .Storage.Booleans(Me.m_T.SortOrder(RowIndex)) = True
                    End Try
                Case DataTypeEnum.tDouble

                    Try
                        .Storage.Doubles(Me.m_T.SortOrder(RowIndex)) = CType(Value, Double)
                    Catch ex As Exception
                        .Storage.Doubles(Me.m_T.SortOrder(RowIndex)) = 0.0
                    End Try
                Case DataTypeEnum.tDecimal

                    Try
                        .Storage.Decimals(Me.m_T.SortOrder(RowIndex)) = CType(Value, Decimal)
                    Catch ex As Exception
                        .Storage.Decimals(Me.m_T.SortOrder(RowIndex)) = 0
                    End Try
                Case DataTypeEnum.tDate

                    ' IsDate accepts Date values and strings that parse as dates. Anything else is
                    ' stored as Date.MinValue.
                    If IsDate(Value) Then
                        .Storage.Dates(Me.m_T.SortOrder(RowIndex)) = CType(Value, Date)
                    Else
                        .Storage.Dates(Me.m_T.SortOrder(RowIndex)) = Date.MinValue
                    End If
                Case DataTypeEnum.tByteArray

                    Try
                        .Storage.ByteArrays(Me.m_T.SortOrder(RowIndex)) = CType(Value, Byte())
                    Catch ex As Exception
                        Dim x() As Byte = {}
                        .Storage.ByteArrays(Me.m_T.SortOrder(RowIndex)) = x
                    End Try
                Case Else
            End Select
            If .ChildCount > 0 Then
                For i As Integer = 0 To .ChildCount - 1
                    Me.m_T.TranslateColumn(.Children(i), Me.m_T.SortOrder(RowIndex), Me.m_T.SortOrder(RowIndex), Me)
                Next
            End If
        End With
        If Not l Is Nothing Then
            Dim mki As MultiKeyIndex
            For Each mki In l
                mki(IndexKey(Me.m_T.SortOrder(RowIndex), mki.ColIxs)) = Me.m_T.SortOrder(RowIndex)
            Next
        End If
        If Me.m_RaiseValueChanged Then
            ' The event carries the visible row index, not the base row.
            RaiseEvent Changed(RowIndex, ColumnIndex)
        End If
    End Sub
    Public Sub SetBaseRowValue(ByVal BaseRowIndex As Integer, ByVal ColumnName As String, ByVal Value As Object)
        Me.SetBaseRowValue(BaseRowIndex, Me.Columns.Column(ColumnName).m_Index, Value)
    End Sub
    ''' <summary>
    ''' Same write order as SetValue, but addressed by base row and without the Changed event. A
    ''' non-date stores Nothing, which for Date equals Date.MinValue.
    ''' </summary>
    Public Sub SetBaseRowValue(ByVal BaseRowIndex As Integer, ByVal ColumnIndex As Integer, ByVal value As Object)
        If BaseRowIndex < 0 OrElse BaseRowIndex >= Me.m_T.BaseRowCount Then Throw New ArgumentException("Invalid BaseRowIndex=" & BaseRowIndex, "BaseRowIndex")
        If ColumnIndex < 0 OrElse ColumnIndex >= Me.m_T.ColumnCount Then Throw New ArgumentException("Invalid ColumnIndex")
        Dim l As ArrayList = CType(Me.m_ColumnUsageHT(ColumnIndex), ArrayList)
        If l IsNot Nothing Then
            Dim mki As MultiKeyIndex
            For Each mki In l
                mki.Remove(IndexKey(BaseRowIndex, mki.ColIxs))
            Next
        End If
        With Me.m_T.Columns(ColumnIndex)
            Select Case .DataType
                Case DataTypeEnum.tString, DataTypeEnum.tString

                    Try
                        .Storage.Strings(BaseRowIndex) = CType(value, String)
                    Catch ex As Exception
                        .Storage.Strings(BaseRowIndex) = ""
                    End Try
                Case DataTypeEnum.tLong

                    Try
                        .Storage.Longs(BaseRowIndex) = CType(value, Long)
                    Catch ex As Exception
                        .Storage.Longs(BaseRowIndex) = 0
                    End Try
                Case DataTypeEnum.tInteger

                    Try
                        .Storage.Integers(BaseRowIndex) = CType(value, Integer)
                    Catch ex As Exception
                        .Storage.Integers(BaseRowIndex) = 0
                    End Try
                Case DataTypeEnum.tShort

                    Try
                        .Storage.Shorts(BaseRowIndex) = CType(value, Short)
                    Catch ex As Exception
                        .Storage.Shorts(BaseRowIndex) = 0
                    End Try
                Case DataTypeEnum.tByte

                    Try
                        .Storage.Bytes(BaseRowIndex) = CType(value, Byte)
                    Catch ex As Exception
                        .Storage.Bytes(BaseRowIndex) = 0
                    End Try
                Case DataTypeEnum.tBoolean

                    Try
                        .Storage.Booleans(BaseRowIndex) = CType(value, Boolean)
                    Catch ex As Exception
                        .Storage.Booleans(BaseRowIndex) = True
                    End Try
                Case DataTypeEnum.tDouble

                    Try
                        .Storage.Doubles(BaseRowIndex) = CType(value, Double)
                    Catch ex As Exception
                        .Storage.Doubles(BaseRowIndex) = 0.0
                    End Try
                Case DataTypeEnum.tDecimal

                    Try
                        .Storage.Decimals(BaseRowIndex) = CType(value, Decimal)
                    Catch ex As Exception
                        .Storage.Decimals(BaseRowIndex) = 0
                    End Try
                Case DataTypeEnum.tDate

                    If IsDate(value) Then
                        .Storage.Dates(BaseRowIndex) = CType(value, Date)
                    Else
                        .Storage.Dates(BaseRowIndex) = Nothing
                    End If
                Case DataTypeEnum.tByteArray

                    Try
                        .Storage.ByteArrays(BaseRowIndex) = CType(value, Byte())
                    Catch ex As Exception
                        Dim x() As Byte = {}
                        .Storage.ByteArrays(BaseRowIndex) = x
                    End Try
                Case Else
            End Select
            If .ChildCount > 0 Then
                For i As Integer = 0 To .ChildCount - 1
                    Me.m_T.TranslateColumn(.Children(i), BaseRowIndex, BaseRowIndex, Me)
                Next
            End If
        End With
        If Not l Is Nothing Then
            Dim mki As MultiKeyIndex
            For Each mki In l
                mki(IndexKey(BaseRowIndex, mki.ColIxs)) = BaseRowIndex
            Next
        End If
    End Sub

    ''' <summary>
    ''' The value converted to T; an empty value (Nothing or DBNull) gives T's default.
    ''' </summary>
    Public Function GetValue(Of T)(ByVal RowIndex As Integer, ByVal ColumnName As String) As T
        Dim value As Object = GetValue(RowIndex, ColumnName)
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return Nothing
        ' Conversion uses the invariant culture, so a double 1.5 read as String gives "1.5" under
        ' any thread culture. Incompatible types throw.
        Return CType(Convert.ChangeType(value, GetType(T), Globalization.CultureInfo.InvariantCulture), T)
    End Function

    ''' <summary>
    ''' An unknown name throws ArgumentException here instead of failing later on a Nothing column.
    ''' </summary>
    Public Function GetValue(ByVal RowIndex As Integer, ByVal ColumnName As String) As Object
        Dim col As Column
        col = Me.m_Columns.Column(ColumnName)
        If col Is Nothing Then Throw New ArgumentException("column doesn't exist: " & ColumnName)
        Return Me.GetValue(RowIndex, col.m_Index)
    End Function
    ''' <summary>
    ''' This and the GetValueAs helpers below use VB CType conversion. A string "42" becomes 42,
    ''' Nothing becomes 0, False or Nothing, and unconvertible values throw InvalidCastException.
    ''' </summary>
    Public Function GetValueAsInt64(ByVal RowIndex As Integer, ByVal ColumnName As String) As Int64
        Return CType(Me.GetValue(RowIndex, ColumnName), Int64)
    End Function
    Public Function GetValueAsInt64(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer) As Int64
        Return CType(Me.GetValue(RowIndex, ColumnIndex), Int64)
    End Function

    Public Function GetValueAsInt32(ByVal RowIndex As Integer, ByVal ColumnName As String) As Int32
        Return CType(Me.GetValue(RowIndex, ColumnName), Int32)
    End Function
    Public Function GetValueAsInt32(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer) As Int32
        Return CType(Me.GetValue(RowIndex, ColumnIndex), Int32)
    End Function

    Public Function GetValueAsDecimal(ByVal RowIndex As Integer, ByVal ColumnName As String) As Decimal
        Return CType(Me.GetValue(RowIndex, ColumnName), Decimal)
    End Function
    Public Function GetValueAsDecimal(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer) As Decimal
        Return CType(Me.GetValue(RowIndex, ColumnIndex), Decimal)
    End Function
    Public Function GetValueAsString(ByVal RowIndex As Integer, ByVal ColumnName As String) As String
        Return CType(Me.GetValue(RowIndex, ColumnName), String)
    End Function
    Public Function GetValueAsString(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer) As String
        Return CType(Me.GetValue(RowIndex, ColumnIndex), String)
    End Function
    Public Function GetValueAsBoolean(ByVal RowIndex As Integer, ByVal ColumnName As String) As Boolean
        Return CType(Me.GetValue(RowIndex, ColumnName), Boolean)
    End Function
    Public Function GetValueAsBoolean(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer) As Boolean
        Return CType(Me.GetValue(RowIndex, ColumnIndex), Boolean)
    End Function
    Public Function GetValueAsDateTime(ByVal RowIndex As Integer, ByVal ColumnName As String) As DateTime
        Return CType(Me.GetValue(RowIndex, ColumnName), DateTime)
    End Function
    Public Function GetValueAsDateTime(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer) As DateTime
        Return CType(Me.GetValue(RowIndex, ColumnIndex), DateTime)
    End Function
    Public Function GetValueAsBinary(ByVal RowIndex As Integer, ByVal ColumnName As String) As Byte()
        Return CType(Me.GetValue(RowIndex, ColumnName), Byte())
    End Function
    Public Function GetValueAsBinary(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer) As Byte()
        Return CType(Me.GetValue(RowIndex, ColumnIndex), Byte())
    End Function
    ''' <summary>
    ''' Reads the base row behind visible row RowIndex. For an asynchronous column whose row is not
    ''' yet translated, it starts a Translator for just that base row before reading. The value
    ''' returned is whatever storage holds at the read. An unknown type returns Nothing.
    ''' </summary>
    Public Function GetValue(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer) As Object
        Dim retval As Object
        If RowIndex < 0 OrElse RowIndex >= Me.m_T.RowCount Then Throw New ArgumentException("Invalid RowIndex")
        If ColumnIndex < 0 OrElse ColumnIndex >= Me.m_T.ColumnCount Then Throw New ArgumentException("Invalid ColumnIndex")
        With Me.m_T.Columns(ColumnIndex)
            If .Asynchronous AndAlso .Storage.IsTranslated(Me.m_T.SortOrder(RowIndex)) = 0 Then
                Dim t As Translator
                t = New Translator(Me, Me.m_T.Columns, ColumnIndex, Me.m_T.SortOrder(RowIndex), Me.m_T.SortOrder(RowIndex), Me.m_T.m_LanguageNumber)
                t.Start()
            End If
            Select Case .DataType
                Case DataTypeEnum.tString, DataTypeEnum.tString
                    retval = .Storage.Strings(Me.m_T.SortOrder(RowIndex))
                Case DataTypeEnum.tLong
                    retval = .Storage.Longs(Me.m_T.SortOrder(RowIndex))
                Case DataTypeEnum.tInteger
                    retval = .Storage.Integers(Me.m_T.SortOrder(RowIndex))
                Case DataTypeEnum.tShort
                    retval = .Storage.Shorts(Me.m_T.SortOrder(RowIndex))
                Case DataTypeEnum.tByte
                    retval = .Storage.Bytes(Me.m_T.SortOrder(RowIndex))
                Case DataTypeEnum.tBoolean
                    retval = .Storage.Booleans(Me.m_T.SortOrder(RowIndex))
                Case DataTypeEnum.tDouble
                    retval = .Storage.Doubles(Me.m_T.SortOrder(RowIndex))
                Case DataTypeEnum.tDecimal
                    retval = .Storage.Decimals(Me.m_T.SortOrder(RowIndex))
                Case DataTypeEnum.tDate
                    retval = .Storage.Dates(Me.m_T.SortOrder(RowIndex))
                Case DataTypeEnum.tByteArray
                    retval = .Storage.ByteArrays(Me.m_T.SortOrder(RowIndex))
                Case Else
            End Select
        End With

        Return retval
    End Function

    ''' <summary>
    ''' Reads from the current row. It throws while there is no current row, e.g. -1 right after
    ''' construction or Clear.
    ''' </summary>
    Public Function GetValue(ByVal ColumnName As String) As Object
        If Me.Columns(ColumnName) = False Then Throw New ArgumentException("column doesn't exist: " & ColumnName)
        If Me.m_T.CurrentRowIndex >= 0 AndAlso Me.m_T.CurrentRowIndex < Me.m_T.RowCount Then
            Return Me.GetValue(Me.m_T.CurrentRowIndex, ColumnName)
        Else
            Throw New ArgumentException("Invalid RowIndex")
        End If
    End Function

    Public Function GetBaseRowValue(ByVal BaseRowIndex As Integer, ByVal ColumnName As String) As Object
        If Me.Columns(ColumnName) = False Then Throw New ArgumentException("column doesn't exist: " & ColumnName)
        Return Me.GetBaseRowValue(BaseRowIndex, Me.Columns.Column(ColumnName).m_Index)
    End Function

    ''' <summary>
    ''' Base-row read with the same range checks and translator trigger as the visible-row version.
    ''' </summary>
    Public Function GetBaseRowValue(ByVal BaseRowIndex As Integer, ByVal ColumnIndex As Integer) As Object
        Dim retval As Object
        If BaseRowIndex < 0 OrElse BaseRowIndex >= Me.m_T.BaseRowCount Then Throw New ArgumentException("Invalid BaseRowIndex")
        If ColumnIndex < 0 OrElse ColumnIndex >= Me.m_T.ColumnCount Then Throw New ArgumentException("Invalid ColumnIndex")
        If Me.m_T.Columns(ColumnIndex).Asynchronous AndAlso Me.m_T.Columns(ColumnIndex).Storage.IsTranslated(BaseRowIndex) = 0 Then
            Dim t As Translator
            t = New Translator(Me, Me.m_T.Columns, ColumnIndex, BaseRowIndex, BaseRowIndex, Me.m_T.m_LanguageNumber)
            t.Start()
        End If
        With Me.m_T.Columns(ColumnIndex)
            Select Case .DataType
                Case DataTypeEnum.tString, DataTypeEnum.tString
                    retval = .Storage.Strings(BaseRowIndex)
                Case DataTypeEnum.tLong
                    retval = .Storage.Longs(BaseRowIndex)
                Case DataTypeEnum.tInteger
                    retval = .Storage.Integers(BaseRowIndex)
                Case DataTypeEnum.tShort
                    retval = .Storage.Shorts(BaseRowIndex)
                Case DataTypeEnum.tByte
                    retval = .Storage.Bytes(BaseRowIndex)
                Case DataTypeEnum.tBoolean
                    retval = .Storage.Booleans(BaseRowIndex)
                Case DataTypeEnum.tDouble
                    retval = .Storage.Doubles(BaseRowIndex)
                Case DataTypeEnum.tDecimal
                    retval = .Storage.Decimals(BaseRowIndex)
                Case DataTypeEnum.tDate
                    retval = .Storage.Dates(BaseRowIndex)
                Case DataTypeEnum.tByteArray
                    retval = .Storage.ByteArrays(BaseRowIndex)
                Case Else
            End Select
        End With
        Return retval
    End Function

    ''' <summary>
    ''' Skips range checks and the translator trigger, so index building reads raw storage only.
    ''' </summary>
    Private Function GetBaseRowValueInternal(ByVal BaseRowIndex As Integer, ByVal ColumnIndex As Integer) As Object
        Dim retval As Object
        With Me.m_T.Columns(ColumnIndex)
            Select Case .DataType
                Case DataTypeEnum.tString, DataTypeEnum.tString
                    retval = .Storage.Strings(BaseRowIndex)
                Case DataTypeEnum.tLong
                    retval = .Storage.Longs(BaseRowIndex)
                Case DataTypeEnum.tInteger
                    retval = .Storage.Integers(BaseRowIndex)
                Case DataTypeEnum.tShort
                    retval = .Storage.Shorts(BaseRowIndex)
                Case DataTypeEnum.tByte
                    retval = .Storage.Bytes(BaseRowIndex)
                Case DataTypeEnum.tBoolean
                    retval = .Storage.Booleans(BaseRowIndex)
                Case DataTypeEnum.tDouble
                    retval = .Storage.Doubles(BaseRowIndex)
                Case DataTypeEnum.tDecimal
                    retval = .Storage.Decimals(BaseRowIndex)
                Case DataTypeEnum.tDate
                    retval = .Storage.Dates(BaseRowIndex)
                Case DataTypeEnum.tByteArray
                    retval = .Storage.ByteArrays(BaseRowIndex)
                Case Else
            End Select
        End With
        Return retval
    End Function
    Public Function GetDisplayValue(ByVal RowIndex As Integer, ByVal ColumnName As String) As String
        Dim col As Column
        col = Me.m_Columns.Column(ColumnName)
        If col Is Nothing Then Throw New ArgumentException("column doesn't exist: " & ColumnName)
        Return Me.GetDisplayValue(RowIndex, col.m_Index)
    End Function
    ''' <summary>
    ''' Strings are returned raw and binary cells as "[Binary]". Every other type goes through VB
    ''' Format with the column's ValueFormat. An unknown type returns Nothing.
    ''' </summary>
    Public Function GetDisplayValue(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer) As String
        Dim si As Integer()
        If RowIndex < 0 OrElse RowIndex >= Me.m_T.RowCount Then Throw New ArgumentException("Invalid RowIndex")
        If ColumnIndex < 0 OrElse ColumnIndex >= Me.m_T.ColumnCount Then Throw New ArgumentException("Invalid ColumnIndex")
        si = Me.m_T.SortOrder
        With Me.m_T.Columns(ColumnIndex)
            If .Asynchronous AndAlso .Storage.IsTranslated(si(RowIndex)) = 0 Then
                Dim t As Translator
                t = New Translator(Me, Me.m_T.Columns, ColumnIndex, si(RowIndex), si(RowIndex), Me.m_T.m_LanguageNumber)
                t.Start()
            End If
            Select Case .DataType
                Case DataTypeEnum.tString, DataTypeEnum.tString
                    Return .Storage.Strings(si(RowIndex))
                Case DataTypeEnum.tLong
                    Return Format(.Storage.Longs(si(RowIndex)), .ValueFormat)
                Case DataTypeEnum.tInteger
                    Return Format(.Storage.Integers(si(RowIndex)), .ValueFormat)
                Case DataTypeEnum.tShort
                    Return Format(.Storage.Shorts(si(RowIndex)), .ValueFormat)
                Case DataTypeEnum.tByte
                    Return Format(.Storage.Bytes(si(RowIndex)), .ValueFormat)
                Case DataTypeEnum.tBoolean
                    Return Format(.Storage.Booleans(si(RowIndex)), .ValueFormat)
                Case DataTypeEnum.tDouble
                    Return Format(.Storage.Doubles(si(RowIndex)), .ValueFormat)
                Case DataTypeEnum.tDecimal
                    Return Format(.Storage.Decimals(si(RowIndex)), .ValueFormat)
                Case DataTypeEnum.tDate
                    Return Format(.Storage.Dates(si(RowIndex)), .ValueFormat)
                Case DataTypeEnum.tByteArray
                    Return "[Binary]"
                Case Else
            End Select
        End With

    End Function
    ''' <summary>
    ''' Builds the SQL literal for one visible cell; the column type comes from the Columns wrapper.
    ''' </summary>
    Public Function GetValueSQL(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer, Optional ByVal WithSingleQuotes As Boolean = True) As String
        Dim Retval As String
        Dim dt As DataTypeEnum
        Dim v As Object

        dt = Me.m_Columns.Column(ColumnIndex).DataType


        v = Me.GetValue(RowIndex, ColumnIndex)
        Select Case dt
            Case DataTypeEnum.tDate
                If IsDate(v) Then
                    ' Ticks 0 is Date.MinValue, which the setters store for missing dates, so it
                    ' is written as NULL.
                    If CType(v, DateTime).Ticks = 0 Then
                        Retval = "NULL"
                    Else
                        Dim columnName As String = Me.m_Columns.Column(ColumnIndex).Name
                        ' The conversion mode comes from the column name. Always converts to
                        ' server time. ContextDependent converts only when the column's validator
                        ' says so for this row, reading the row through TableAccessor. Any other
                        ' mode writes the value unchanged. The result uses the ODBC timestamp
                        ' escape.
                        Dim conversionMode As PropertyConversion = Portal.CurrentInstance.TimeZoneConversion.IsRequiredForProperty(columnName)
                        If conversionMode = PropertyConversion.Always Then
                            Retval = "{ ts '" & Format(Portal.CurrentInstance.TimeZoneConversion.ToServerTime(columnName, CType(v, Date)), "yyyy-MM-dd HH:mm:ss") & "' } "
                        ElseIf conversionMode = PropertyConversion.ContextDependent AndAlso Portal.CurrentInstance.TimeZoneConversion.GetContextValidator(columnName).IsRequired(New TableAccessor(Me), RowIndex) Then
                            Retval = "{ ts '" & Format(Portal.CurrentInstance.TimeZoneConversion.ToServerTime(columnName, CType(v, Date)), "yyyy-MM-dd HH:mm:ss") & "' } "
                        Else
                            Retval = "{ ts '" & Format(CType(v, Date), "yyyy-MM-dd HH:mm:ss") & "' } "
                        End If
                    End If
                Else
                    Retval = "NULL"
                End If
            Case DataTypeEnum.tString
                If WithSingleQuotes Then
                    Try
                        ' Single quotes are doubled, e.g. it's becomes 'it''s'.
                        Retval = "'" & Replace(CType(v, String), "'", "''") & "'"
                    Catch
                        Retval = "''"
                    End Try
                Else
                    Try
                        Retval = Replace(CType(v, String), "'", "''")
                    Catch
                        Retval = ""
                    End Try
                End If
            Case DataTypeEnum.tByteArray
                Try
                    Dim b() As Byte
                    b = CType(v, Byte())
                    If b Is Nothing Then
                        Retval = "NULL"
                    Else
                        ' The exception is thrown inside the Try and caught just below, so
                        ' anything over 8000 bytes yields "0x"; for example, 9000 bytes gives
                        ' "0x".
                        If b.Length > 8000 Then
                            Throw New ArgumentException("Binary field overflow")
                        Else
                            Retval = TextConverter.ByteArrayToText(b)
                        End If
                    End If
                Catch
                    Retval = "0x"
                End Try
            Case DataTypeEnum.tBoolean
                Try
                    ' Booleans become 1 or 0. A value that cannot be converted gives an empty
                    ' string.
                    If CType(v, Boolean) Then
                        Retval = "1"
                    Else
                        Retval = "0"
                    End If
                Catch
                    Retval = ""
                End Try
            Case DataTypeEnum.tString
                If CType(v, String) = "" Then
                    Retval = "NULL"
                ElseIf WithSingleQuotes Then

                    Try
                        Retval = "'" & Replace(CStr(v), "'", "''") & "'"
                    Catch
                        Retval = "''"
                    End Try
                Else
                    Try
                        Retval = Replace(CStr(v), "'", "''")
                    Catch
                        Retval = ""
                    End Try
                End If
            Case Else
                Try
                    ' Numeric and remaining types are formatted by CDBStr. A failure gives an
                    ' empty string.
                    Retval = CDBStr(v)
                Catch
                    Retval = ""
                End Try
        End Select
        Return Retval
    End Function

    ''' <summary>
    ''' Re-runs translation for each translated column with that column's own format and translation
    ''' settings, in the current language.
    ''' </summary>
    Private Sub RetranslateColumns()
        For i As Integer = 0 To Me.Columns.Count - 1
            If Me.Columns.Column(i).IsTranslated Then
                Me.Columns.Column(i).Translate(Me.Columns.Column(i).TranslateFormat, Me.Columns.Column(i).Translation, "")
            End If
        Next
    End Sub


    ''' <summary>
    ''' Maps a lower-case format name to an ArrayList of ids waiting for DoFullTranslation. It is
    ''' Nothing until the first id is queued.
    ''' </summary>
    Friend m_fulltranslate As Hashtable
    ''' <summary>
    ''' Maps a Long id to its label, or to "" when the service returned the id's own digits.
    ''' ClearIndex and Clear never empty it.
    ''' </summary>
    Friend m_fulltranslateResolved As Hashtable
    ''' <summary>
    ''' Maps a lower-case ";"-joined column list to its MultiKeyIndex. Its entries point at base row
    ''' numbers.
    ''' </summary>
    Private m_ColumnIndexHT As New Hashtable
    Private m_ColumnUsageHT As New Hashtable ' for every column an array with all indexes using the column

    ''' <summary>
    ''' Reset by Sort and ClearIndex.
    ''' </summary>
    Friend m_ReverseSort() As Integer = Nothing



    ''' <summary>
    ''' Builds a plain-text dump in visible row order. It starts with a lone carriage return and the
    ''' header, then a dash rule per column joined with "+". The absolute column width is used
    ''' because the width can be negative. One line per row follows, with cells joined by "|".
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb As New Text.StringBuilder
        sb.Append(Chr(13))
        sb.Append(Me.m_Columns.ToString)
        sb.Append(Chr(13) & Chr(10))
        For i As Integer = 0 To Me.m_Columns.Count - 1
            If i > 0 Then sb.Append("+")
            sb.Append("-"c, Math.Abs(Me.m_Columns.ToStringColumnWidth(i)))
        Next
        sb.Append(Chr(13) & Chr(10))
        For i As Integer = 0 To Me.RowCount - 1
            For j As Integer = 0 To Me.m_Columns.Count - 1
                If j > 0 Then sb.Append("|")
                sb.Append(Me.m_Columns.FormatAndAlign(j, Me.GetValue(i, j)))
            Next
            sb.Append(Chr(13) & Chr(10))
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' columns is a ";"-separated list. For example, "Name;Qty" prints only those two columns, in
    ''' that order.
    ''' </summary>
    Public Overloads Function ToString(ByVal columns As String) As String
        Dim sb As New Text.StringBuilder
        sb.Append(Chr(13))
        sb.Append(Me.m_Columns.ToString(columns))
        sb.Append(Chr(13) & Chr(10))
        Dim arr() As String
        Dim i, j, k As Integer
        arr = Split(columns, ";")
        For i = 0 To arr.GetUpperBound(0)
            If i > 0 Then sb.Append("+")
            j = Me.Columns.Column(arr(i)).Index
            sb.Append("-"c, Math.Abs(Me.m_Columns.ToStringColumnWidth(j)))
        Next
        sb.Append(Chr(13) & Chr(10))
        For i = 0 To Me.RowCount - 1
            For j = 0 To arr.GetUpperBound(0)
                If j > 0 Then sb.Append("|")
                k = Me.Columns.Column(arr(j)).Index
                sb.Append(Me.m_Columns.FormatAndAlign(k, Me.GetValue(i, k)))
            Next
            sb.Append(Chr(13) & Chr(10))
        Next
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Gives the time zone context validator read access to this table. Exists reports whether a
    ''' column name is known, and GetValue reads by visible row index.
    ''' </summary>
    Private Class TableAccessor
        Implements OblaTec.BW2Browser.TimeZoneConversion.TableAccessor

        Private m_T As Table
        Public Sub New(ByVal t As Table)
            Me.m_T = t
        End Sub

        Public Function Exists(ByVal name As String) As Boolean Implements OblaTec.BW2Browser.TimeZoneConversion.TableAccessor.Exists
            Return Me.m_T.Columns(name)
        End Function

        Public Function GetValue(ByVal index As Integer, ByVal name As String) As Object Implements OblaTec.BW2Browser.TimeZoneConversion.TableAccessor.GetValue
            Return Me.m_T.GetValue(index, name)
        End Function
    End Class
End Class
End Namespace
