' Wraps an in-memory columnar table whose values live in typed per-column arrays addressed by base
' row. A sort-order array maps each visible row index onto a base row. Reads, writes and lookups
' by view index go through that mapping. Lookups by key scan the storage arrays, then translate
' the base row back through the sort order. Whole tables round-trip through a binary form, which
' is also used to copy them. Byte-array "stream" columns can hold nested one-row tables, and
' ExtractStreamColumns unpacks them into ordinary columns. AddCols must run whenever the structure
' is reloaded so that name lookups match the new columns.
Option Compare Text

Imports System.IO
Imports OblaTec.BW2Global

Namespace Tools

    Public Class Table

        ''' <summary>
        ''' Holds every piece of table state: column definitions with their storage arrays, the sort
        ''' order, row counts and the current row. Save, Load, the byte methods and Clone all read
        ''' or replace this whole value.
        ''' </summary>
        Friend m_T As TableStructure

        Private m_Rows As Rows
        Private m_Columns As Columns
        Private m_SortIndices As SortIndexes
        Private m_Filters As Filters
        ''' <summary>
        ''' Set to True only on the new table built by ExtractStreamColumns; SetBytes and Clear
        ''' leave it as it was.
        ''' </summary>
        Private m_IsExtractedStreamTable As Boolean
        ''' <summary>
        ''' Gates the Changed event in SetValue and UpdateByItemID. It starts False, so no Changed
        ''' events fire until a caller turns it on.
        ''' </summary>
        Private m_RaiseValueChanged As Boolean
        ''' <summary>
        ''' Raised by the CurrentRowIndex setter when the value actually changes, and by Sort when
        ''' sorting moves the current row.
        ''' </summary>
        Public Event CurrentRowIndexChanged(ByVal NewIndex As Integer, ByVal OldIndex As Integer)
        ''' <summary>
        ''' SetValue raises this with the view row index; UpdateByItemID raises it with the base row
        ''' index.
        ''' </summary>
        Public Event Changed(ByVal RowIndex As Integer, ByVal ColIndex As Integer)

        ''' <summary>
        ''' The Rows, Columns, SortIndexes and Filters helpers are each given this Table, so they
        ''' read and modify m_T through it rather than holding their own copy.
        ''' </summary>
        Public Sub New()
            m_Rows = New Rows(Me)
            m_Columns = New Columns(Me)
            m_SortIndices = New SortIndexes(Me)
            m_Filters = New Filters(Me)
            m_IsExtractedStreamTable = False
            m_RaiseValueChanged = False
            ' ReDim to -1 gives zero-length arrays rather than Nothing, so loops over columns and
            ' sort fields run zero times on an empty table instead of failing.
            ReDim m_T.Columns(-1)
            ReDim m_T.SortFields(-1)
            ' -1 means no current row. GetValue(ColumnName) rejects any current index outside 0 to
            ' RowCount - 1.
            m_T.CurrentRowIndex = -1
        End Sub

        Public Sub Save(ByVal FileName As String)
            m_T.Save(FileName)
        End Sub

        ''' <summary>
        ''' The file is read fully into m_T before the reader and stream are closed in Finally, so
        ''' they are released even if parsing throws. AddCols then runs only after a successful
        ''' read.
        ''' </summary>
        Public Sub Load(ByVal Filename As String)
            Dim FileStream As New FileStream(Filename, FileMode.Open, FileAccess.Read)
            Dim br As New BinaryReader(FileStream)
            Try
                m_T.CreateFromBinaryReader(br)
            Finally
                br.Close()
                FileStream.Close()
            End Try
            ' The name-to-column map in m_Columns is built from m_T.Columns; without this rebuild,
            ' name lookups would still point at the previous column layout.
            AddCols()
        End Sub

        Public Sub WriteToBinaryWriter(ByVal bw As BinaryWriter)
            m_T.WriteToBinaryWriter(bw)
        End Sub

        ''' <summary>
        ''' Replaces the table contents from the reader's current position and rebuilds the column
        ''' name map. SetBytes, Clone and nested stream unpacking all rely on this.
        ''' </summary>
        Public Sub CreateFromBinaryReader(ByVal br As BinaryReader)
            m_T.CreateFromBinaryReader(br)
            AddCols()
        End Sub

        ''' <summary>
        ''' Turns an arbitrary value into the CLR type of a column, never throwing on a bad value.
        ''' DBNull or a failed conversion yields the type's default: 0, False, "", Nothing for byte
        ''' arrays, or DateTime.MinValue for dates. For example, for tInteger, "42" gives 42 and
        ''' "abc" gives 0. A Nothing value also gives 0 for numeric types, because CType of Nothing
        ''' to a value type is its default.
        ''' </summary>
        Friend Shared Function GetTypeSpecificValue(ByVal DataType As DataTypeEnum, ByVal Value As Object) As Object
            Select Case DataType
                Case DataTypeEnum.tLong
                    Dim Var As Int64
                    If Not (TypeOf Value Is DBNull) Then
                        Try
                            Var = CType(Value, Int64)
                        Catch
                        End Try
                    End If
                    Return Var
                Case DataTypeEnum.tInteger
                    Dim Var As Int32
                    If Not (TypeOf Value Is DBNull) Then
                        Try
                            Var = CType(Value, Int32)
                        Catch
                        End Try
                    End If
                    Return Var
                Case DataTypeEnum.tShort
                    Dim Var As Int16
                    If Not (TypeOf Value Is DBNull) Then
                        Try
                            Var = CType(Value, Int16)
                        Catch
                        End Try
                    End If
                    Return Var
                Case DataTypeEnum.tByte
                    Dim Var As Byte
                    If Not (TypeOf Value Is DBNull) Then
                        Try
                            Var = CType(Value, Byte)
                        Catch
                        End Try
                    End If
                    Return Var
                Case DataTypeEnum.tBoolean
                    Dim Var As Boolean = False
                    If Not (TypeOf Value Is DBNull) Then
                        Try
                            Var = CType(Value, Boolean)
                        Catch
                        End Try
                    End If
                    Return Var
                Case DataTypeEnum.tDecimal
                    Dim Var As Decimal
                    If Not (TypeOf Value Is DBNull) Then
                        Try
                            Var = CType(Value, Decimal)
                        Catch
                        End Try
                    End If
                    Return Var
                Case DataTypeEnum.tDouble
                    Dim Var As Double
                    If Not (TypeOf Value Is DBNull) Then
                        Try
                            Var = CType(Value, Double)
                        Catch
                        End Try
                    End If
                    Return Var
                Case DataTypeEnum.tDate
                    ' IsDate accepts both DateTime values and strings that parse as dates, so an
                    ' unparseable string falls through to DateTime.MinValue.
                    If (IsDate(Value)) Then
                        Return (CType(Value, DateTime))
                    Else
                        Return (DateTime.MinValue)
                    End If
                Case DataTypeEnum.tString, DataTypeEnum.tString
                    Dim var As String = ""
                    If Not (TypeOf Value Is DBNull) Then
                        ' A Nothing value makes ToString throw; the exception is swallowed, so the
                        ' result stays "".
                        Try
                            var = Value.ToString()
                        Catch
                        End Try
                    End If
                    Return (var)
                Case DataTypeEnum.tByteArray
                    Dim var As Byte() = Nothing
                    If Not (TypeOf Value Is DBNull) Then
                        Try
                            ' Only an actual Byte() converts; any other object leaves the result
                            ' as Nothing.
                            var = CType(Value, Byte())
                        Catch
                        End Try
                    End If
                    Return (var)
                ' Unrecognised data types are treated like strings.
                Case Else
                    Dim var As String = ""
                    If Not (TypeOf Value Is DBNull) Then
                        Try
                            var = Value.ToString()
                        Catch
                        End Try
                    End If
                    Return (var)
            End Select
        End Function

        ''' <summary>
        ''' Serialises the whole table into a byte array in the same format that SetBytes and
        ''' CreateFromBinaryReader read back.
        ''' </summary>
        Public Function GetBytes() As Byte()
            Dim MemoryStream As New MemoryStream
            Dim Writer As New BinaryWriter(MemoryStream)
            WriteToBinaryWriter(Writer)
            ' ToArray copies the bytes written so far, so the result is complete before the writer
            ' and stream are closed.
            GetBytes = MemoryStream.ToArray()
            Writer.Close()
            MemoryStream.Close()
        End Function

        ''' <summary>
        ''' A Nothing or empty array empties the table instead of failing. If parsing fails, the
        ''' table is cleared before the wrapped exception is rethrown, so it is never left
        ''' half-loaded.
        ''' </summary>
        Public Sub SetBytes(ByVal b() As Byte)
            If b Is Nothing OrElse b.Length = 0 Then
                Clear()
                Exit Sub
            End If
            Dim MemoryStream As New MemoryStream(b)
            Dim Reader As New BinaryReader(MemoryStream)
            Try
                CreateFromBinaryReader(Reader)
            Catch ex As Exception
                Clear()
                Throw New BW2Exception("unable to setbytes: " + ex.Message, ex)
            Finally
                Reader.Close()
                MemoryStream.Close()
            End Try
        End Sub

        ''' <summary>
        ''' Produces the stream-row layout: a 4-byte integer prefix followed by the normal table
        ''' bytes. SetStreamRowBytes and ExtractStreamColumn skip this prefix when reading.
        ''' </summary>
        Public Function GetStreamRowBytes() As Byte()
            Dim MemoryStream As New MemoryStream
            Dim Writer As New BinaryWriter(MemoryStream)
            ' Writer.Write(0) writes a 32-bit Integer, matching the ReadInt32 that readers of this
            ' layout consume first.
            Writer.Write(0)
            WriteToBinaryWriter(Writer)
            GetStreamRowBytes = MemoryStream.ToArray()
            Writer.Close()
            MemoryStream.Close()
        End Function

        ''' <summary>
        ''' Mirrors SetBytes for the prefixed layout from GetStreamRowBytes. Empty input clears the
        ''' table, and a parse error clears it before rethrowing.
        ''' </summary>
        Public Sub SetStreamRowBytes(ByVal b() As Byte)
            If b Is Nothing OrElse b.Length = 0 Then
                Clear()
                Exit Sub
            End If
            Dim MemoryStream As New MemoryStream(b)
            Dim Reader As New BinaryReader(MemoryStream)
            ' Discards the 4-byte prefix; its value is not checked. An array shorter than 4 bytes
            ' throws here, before the Try, so the table is not cleared in that case.
            Reader.ReadInt32()
            Try
                CreateFromBinaryReader(Reader)
            Catch ex As Exception
                Clear()
                Throw New Exception("unable to setbytes: " + ex.Message, ex)
            End Try
            Reader.Close()
            MemoryStream.Close()
        End Sub

        Public ReadOnly Property Columns() As Columns
            Get
                Return (m_Columns)
            End Get
        End Property

        Public ReadOnly Property Rows() As Rows
            Get
                Return (m_Rows)
            End Get
        End Property

        Public ReadOnly Property SortIndexes() As SortIndexes
            Get
                Return (m_SortIndices)
            End Get
        End Property

        Public ReadOnly Property Filters() As Filters
            Get
                Return (m_Filters)
            End Get
        End Property

        ''' <summary>
        ''' Counts the rows reachable by view index, which is the range every RowIndex parameter is
        ''' checked against. BaseRowCount, the number of stored rows, may differ.
        ''' </summary>
        Public ReadOnly Property RowCount() As Integer
            Get
                Return (m_T.RowCount)
            End Get
        End Property

        ''' <summary>
        ''' The setter does not check the range; any value, including -1 or one past the end, is
        ''' stored. The event is raised only when the value differs from the old one.
        ''' </summary>
        Public Property CurrentRowIndex() As Integer
            Get
                Return (m_T.CurrentRowIndex)
            End Get
            Set(ByVal Value As Integer)
                If m_T.CurrentRowIndex <> Value Then
                    Dim OldIndex As Integer = m_T.CurrentRowIndex
                    m_T.CurrentRowIndex = Value
                    RaiseEvent CurrentRowIndexChanged(m_T.CurrentRowIndex, OldIndex)
                End If
            End Set
        End Property

        Public Property RaiseValueChanged() As Boolean
            Get
                Return (m_RaiseValueChanged)
            End Get
            Set(ByVal Value As Boolean)
                m_RaiseValueChanged = Value
            End Set
        End Property

        Public ReadOnly Property IsExtractedStreamTable() As Boolean
            Get
                Return (m_IsExtractedStreamTable)
            End Get
        End Property

        ''' <summary>
        ''' Columns(ColumnName) is used as an existence test; an unknown name throws instead of
        ''' returning -1.
        ''' </summary>
        Public Function GetRowIndex(ByVal key As Object, ByVal ColumnName As String) As Integer
            If Not (Columns(ColumnName)) Then Throw New ArgumentException("column doesn't exist: " + ColumnName)
            Return (GetRowIndex(key, Columns.Column(ColumnName).m_Index))
        End Function

        Public Function GetBaseRowIndex(ByVal key As Object, ByVal ColumnName As String) As Integer
            If Not (Columns(ColumnName)) Then Throw New ArgumentException("column doesn't exist: " + ColumnName)
            Return (GetBaseRowIndex(key, Columns.Column(ColumnName).m_Index))
        End Function

        ''' <summary>
        ''' Finds the first base row whose value in the column equals key, then returns that row's
        ''' position in the sort order, i.e. its view index. For example, with Strings =
        ''' {"a","b","c"} and SortOrder = {2,0,1}, key "a" matches base row 0, which sits at
        ''' position 1, so 1 is returned. A match outside the first RowCount sort entries also gives
        ''' -1.
        ''' </summary>
        Public Function GetRowIndex(ByVal key As Object, ByVal ColumnIndex As Integer) As Integer
            Dim BaseRowIndex As Integer = -1
            ' An invalid column, a missing sort order or no visible rows all return -1 without
            ' looking at key.
            If ColumnIndex < 0 OrElse ColumnIndex >= m_T.ColumnCount Then Return BaseRowIndex
            If m_T.SortOrder Is Nothing Then Return BaseRowIndex
            If m_T.RowCount <= 0 Then Return BaseRowIndex
            With m_T.Columns(ColumnIndex)
                Select Case .DataType
                    Case DataTypeEnum.tString, DataTypeEnum.tString
                        ' Key is converted with CType, so an incompatible key throws
                        ' InvalidCastException rather than returning -1.
                        Dim Value As String = CType(key, String)
                        ' Array.IndexOf compares strings with String.Equals, which is
                        ' case-sensitive, even though Option Compare Text makes = case-insensitive
                        ' elsewhere in this file.
                        BaseRowIndex = Array.IndexOf(.Storage.Strings, Value, 0, m_T.BaseRowCount)
                    Case DataTypeEnum.tLong
                        Dim Value As Int64 = CType(key, Int64)
                        BaseRowIndex = Array.IndexOf(.Storage.Longs, Value, 0, m_T.BaseRowCount)
                    Case DataTypeEnum.tInteger
                        Dim Value As Int32 = CType(key, Int32)
                        BaseRowIndex = Array.IndexOf(.Storage.Integers, Value, 0, m_T.BaseRowCount)
                    Case DataTypeEnum.tShort
                        Dim Value As Int16 = CType(key, Int16)
                        BaseRowIndex = Array.IndexOf(.Storage.Shorts, Value, 0, m_T.BaseRowCount)
                    Case DataTypeEnum.tByte
                        Dim Value As Byte = CType(key, Byte)
                        BaseRowIndex = Array.IndexOf(.Storage.Bytes, Value, 0, m_T.BaseRowCount)
                    Case DataTypeEnum.tBoolean
                        Dim Value As Boolean = CType(key, Boolean)
                        BaseRowIndex = Array.IndexOf(.Storage.Booleans, Value, 0, m_T.BaseRowCount)
                    Case DataTypeEnum.tDouble
                        Dim Value As Double = CType(key, Double)
                        BaseRowIndex = Array.IndexOf(.Storage.Doubles, Value, 0, m_T.BaseRowCount)
                    Case DataTypeEnum.tDecimal
                        Dim Value As Decimal = CType(key, Decimal)
                        BaseRowIndex = Array.IndexOf(.Storage.Decimals, Value, 0, m_T.BaseRowCount)
                    Case DataTypeEnum.tDate
                        Dim Value As DateTime = CType(key, DateTime)
                        BaseRowIndex = Array.IndexOf(.Storage.Dates, Value, 0, m_T.BaseRowCount)
                    Case DataTypeEnum.tByteArray
                        Throw New ArgumentException("Byte array types not allowed")
                    Case Else
                        Throw New ArgumentException("unknown type")
                End Select

            End With
            ' Searches only the first RowCount entries of SortOrder. A base row that is stored but
            ' not listed there therefore gives -1.
            GetRowIndex = Array.IndexOf(m_T.SortOrder, BaseRowIndex, 0, m_T.RowCount)
        End Function

        ''' <summary>
        ''' Same key search as GetRowIndex but returns the base row directly, or -1 if nothing
        ''' matches. The column index is not range-checked here, and hidden rows can still be found.
        ''' </summary>
        Public Function GetBaseRowIndex(ByVal key As Object, ByVal ColumnIndex As Integer) As Integer
            With m_T.Columns(ColumnIndex)
                Select Case .DataType
                    Case DataTypeEnum.tString, DataTypeEnum.tString
                        Dim Value As String = CType(key, String)
                        GetBaseRowIndex = Array.IndexOf(.Storage.Strings, Value, 0, m_T.BaseRowCount)
                    Case DataTypeEnum.tLong
                        Dim Value As Int64 = CType(key, Int64)
                        GetBaseRowIndex = Array.IndexOf(.Storage.Longs, Value, 0, m_T.BaseRowCount)
                    Case DataTypeEnum.tInteger
                        Dim Value As Int32 = CType(key, Int32)
                        GetBaseRowIndex = Array.IndexOf(.Storage.Integers, Value, 0, m_T.BaseRowCount)
                    Case DataTypeEnum.tShort
                        Dim Value As Int16 = CType(key, Int16)
                        GetBaseRowIndex = Array.IndexOf(.Storage.Shorts, Value, 0, m_T.BaseRowCount)
                    Case DataTypeEnum.tByte
                        Dim Value As Byte = CType(key, Byte)
                        GetBaseRowIndex = Array.IndexOf(.Storage.Bytes, Value, 0, m_T.BaseRowCount)
                    Case DataTypeEnum.tBoolean
                        Dim Value As Boolean = CType(key, Boolean)
                        GetBaseRowIndex = Array.IndexOf(.Storage.Booleans, Value, 0, m_T.BaseRowCount)
                    Case DataTypeEnum.tDouble
                        Dim Value As Double = CType(key, Double)
                        GetBaseRowIndex = Array.IndexOf(.Storage.Doubles, Value, 0, m_T.BaseRowCount)
                    Case DataTypeEnum.tDecimal
                        Dim Value As Decimal = CType(key, Decimal)
                        GetBaseRowIndex = Array.IndexOf(.Storage.Decimals, Value, 0, m_T.BaseRowCount)
                    Case DataTypeEnum.tDate
                        Dim Value As DateTime = CType(key, DateTime)
                        GetBaseRowIndex = Array.IndexOf(.Storage.Dates, Value, 0, m_T.BaseRowCount)
                    Case DataTypeEnum.tByteArray
                        Throw New ArgumentException("Byte array types not allowed")
                    Case Else
                        Throw New ArgumentException("unknown type")
                End Select

            End With
        End Function

        ''' <summary>
        ''' Deletes only the first base row whose value equals Value, scanning in storage order,
        ''' then returns. Other rows with the same value remain.
        ''' </summary>
        Public Sub DeleteByValue(ByVal Value As Object, ByVal Column As String)
            If Not m_Columns(Column) Then Throw New Exception("unknown column: " + Column)
            Dim ColIndex As Integer = m_Columns.Column(Column).Index
            Dim BaseRowIndex As Integer
            With m_T
                Dim Bl As Boolean
                For BaseRowIndex = 0 To .BaseRowCount - 1
                    Bl = False
                    Select Case .Columns(ColIndex).DataType
                        ' Value is converted with CType on each row, so an incompatible Value
                        ' throws on the first comparison.
                        Case DataTypeEnum.tBoolean : Bl = .Columns(ColIndex).Storage.Booleans(BaseRowIndex) = CType(Value, Boolean)
                        Case DataTypeEnum.tByte : Bl = .Columns(ColIndex).Storage.Bytes(BaseRowIndex) = CType(Value, Byte)
                        Case DataTypeEnum.tByteArray
                            Dim o As Byte() = CType(Value, Byte())
                            Dim o2 As Byte() = CType(.Columns(ColIndex).Storage.ByteArrays(BaseRowIndex), Byte())
                            ' Byte arrays match only when they have the same length and equal
                            ' bytes at every position. A stored Nothing never matches.
                            If o2 IsNot Nothing AndAlso o.Length = o2.Length Then
                                Bl = True
                                For i As Integer = 0 To o.GetUpperBound(0)
                                    If o(i) <> o2(i) Then
                                        Bl = False
                                        Exit For
                                    End If
                                Next
                            Else
                                Bl = False
                            End If
                        Case DataTypeEnum.tDate : Bl = (.Columns(ColIndex).Storage.Dates(BaseRowIndex) = CType(Value, DateTime))
                        Case DataTypeEnum.tDecimal : Bl = (.Columns(ColIndex).Storage.Decimals(BaseRowIndex) = CType(Value, Decimal))
                        Case DataTypeEnum.tDouble : Bl = (.Columns(ColIndex).Storage.Doubles(BaseRowIndex) = CType(Value, Double))
                        Case DataTypeEnum.tInteger : Bl = (.Columns(ColIndex).Storage.Integers(BaseRowIndex) = CType(Value, Int32))
                        Case DataTypeEnum.tLong : Bl = (.Columns(ColIndex).Storage.Longs(BaseRowIndex) = CType(Value, Int64))
                        Case DataTypeEnum.tShort : Bl = (.Columns(ColIndex).Storage.Shorts(BaseRowIndex) = CType(Value, Int16))
                        ' Under Option Compare Text this = is case-insensitive, so Value "ABC"
                        ' deletes a row holding "abc". That differs from the case-sensitive
                        ' Array.IndexOf in GetRowIndex.
                        Case DataTypeEnum.tString, DataTypeEnum.tString : Bl = (.Columns(ColIndex).Storage.Strings(BaseRowIndex) = CType(Value, String))
                    End Select
                    If Bl Then
                        ' RemoveRow takes a base row index, which is why the loop walks storage
                        ' rather than view rows.
                        .RemoveRow(BaseRowIndex)
                        Exit Sub
                    End If
                Next
            End With
        End Sub

        ''' <summary>
        ''' Copies one row of another Table into base row RowIndex of this table, column by column,
        ''' matching columns by name. TableRowIndex is a view index of the source, because it is
        ''' read through Table.GetValue. Source columns with no same-named local column are skipped.
        ''' </summary>
        Friend Sub UpdateByItemID(ByVal ItemID As Long, ByVal RowIndex As Integer, ByVal Table As Table, ByVal TableRowIndex As Integer)
            Dim ColIndex, LocalColIndex, X As Integer
            Dim Cols As Columns = Table.Columns
            If RowIndex < 0 OrElse RowIndex >= m_T.BaseRowCount Then Throw New ArgumentException("Invalid RowIndex")
            If TableRowIndex < 0 OrElse TableRowIndex >= Table.RowCount Then Throw New ArgumentException("Invalid RowIndex")
            With m_T
                ' For each source column, the inner loop finds the first local column with the
                ' same name. Option Compare Text makes that comparison case-insensitive.
                For ColIndex = 0 To Cols.Count - 1
                    Dim Found As Boolean = False
                    For LocalColIndex = 0 To .ColumnCount - 1
                        If .Columns(LocalColIndex).Name = Cols.Column(ColIndex).Name Then Found = True : Exit For
                    Next
                    If Found Then
                        With .Columns(LocalColIndex)
                            Select Case .DataType
                                Case DataTypeEnum.tString, DataTypeEnum.tString
                                    ' A failed conversion writes the type's fallback instead of
                                    ' throwing: "" for strings, 0 for numbers, True for Boolean,
                                    ' an empty array for byte arrays. These are the same fallbacks
                                    ' SetValue uses.
                                    Try : .Storage.Strings(RowIndex) = CType(Table.GetValue(TableRowIndex, Cols.Column(ColIndex).m_Index), String) : Catch : .Storage.Strings(RowIndex) = "" : End Try
                                Case DataTypeEnum.tLong
                                    Try : .Storage.Longs(RowIndex) = CType(Table.GetValue(TableRowIndex, Cols.Column(ColIndex).m_Index), Int64) : Catch : .Storage.Longs(RowIndex) = 0 : End Try
                                Case DataTypeEnum.tInteger
                                    Try : .Storage.Integers(RowIndex) = CType(Table.GetValue(TableRowIndex, Cols.Column(ColIndex).m_Index), Int32) : Catch : .Storage.Integers(RowIndex) = 0 : End Try
                                Case DataTypeEnum.tShort
                                    Try : .Storage.Shorts(RowIndex) = CType(Table.GetValue(TableRowIndex, Cols.Column(ColIndex).m_Index), Int16) : Catch : .Storage.Shorts(RowIndex) = 0 : End Try
                                Case DataTypeEnum.tByte
                                    Try : .Storage.Bytes(RowIndex) = CType(Table.GetValue(TableRowIndex, Cols.Column(ColIndex).m_Index), Byte) : Catch : .Storage.Bytes(RowIndex) = 0 : End Try
                                Case DataTypeEnum.tBoolean
                                    Try : .Storage.Booleans(RowIndex) = CType(Table.GetValue(TableRowIndex, Cols.Column(ColIndex).m_Index), Boolean) : Catch : .Storage.Booleans(RowIndex) = True : End Try
                                Case DataTypeEnum.tDouble
                                    Try : .Storage.Doubles(RowIndex) = CType(Table.GetValue(TableRowIndex, Cols.Column(ColIndex).m_Index), Double) : Catch : .Storage.Doubles(RowIndex) = 0 : End Try
                                Case DataTypeEnum.tDecimal
                                    Try : .Storage.Decimals(RowIndex) = CType(Table.GetValue(TableRowIndex, Cols.Column(ColIndex).m_Index), Decimal) : Catch : .Storage.Decimals(RowIndex) = 0 : End Try
                                Case DataTypeEnum.tDate
                                    ' Reads the source value twice: once to test it with IsDate
                                    ' and once to store it. A non-date stores Nothing, the default
                                    ' DateTime.
                                    If IsDate(Table.GetValue(TableRowIndex, Cols.Column(ColIndex).m_Index)) Then
                                        .Storage.Dates(RowIndex) = CType(Table.GetValue(TableRowIndex, Cols.Column(ColIndex).m_Index), DateTime)
                                    Else
                                        .Storage.Dates(RowIndex) = Nothing
                                    End If
                                Case DataTypeEnum.tByteArray
                                    Try : .Storage.ByteArrays(RowIndex) = CType(Table.GetValue(TableRowIndex, Cols.Column(ColIndex).m_Index), Byte()) : Catch : Dim B() As Byte = {} : .Storage.ByteArrays(RowIndex) = B : End Try
                            End Select
                            ' Dependent child columns are recomputed for this one row right after
                            ' the write, so derived values reflect the new value.
                            If .ChildCount > 0 Then
                                For X = 0 To .ChildCount - 1
                                    m_T.TranslateColumn(.Children(X), RowIndex, RowIndex)
                                Next
                            End If
                            ' Unlike SetValue, this raises the event with the base row index.
                            If m_RaiseValueChanged Then RaiseEvent Changed(RowIndex, LocalColIndex)
                        End With
                    End If
                Next
            End With
        End Sub

        ''' <summary>
        ''' Unpacks stream columns with no definition table, so every property found in the nested
        ''' rows becomes a column.
        ''' </summary>
        Public Function ExtractStreamColumns() As Table
            Return (ExtractStreamColumns(Nothing))
        End Function

        ''' <summary>
        ''' Maps an integer property-type code to a column type. Codes 2 and 5 share tLong, codes 9
        ''' and 10 share tByteArray, and any code not listed falls back to tString.
        ''' </summary>
        Public Shared Function DatatypeFromPropertyType(ByVal d As Integer) As DataTypeEnum
            Select Case d
                Case 4 : Return DataTypeEnum.tBoolean
                Case 9, 10 : Return DataTypeEnum.tByteArray
                Case 7 : Return DataTypeEnum.tDate
                Case 3 : Return DataTypeEnum.tDecimal
                Case 2, 5 : Return (DataTypeEnum.tLong)
                Case Else : Return DataTypeEnum.tString
            End Select
        End Function

        ''' <summary>
        ''' Builds a new table with one row per stored row of this table. Ordinary columns are
        ''' copied unchanged. Byte-array columns whose names start with "stream_", or that are named
        ''' "itempropertystream_values", are replaced by the properties in their nested one-row
        ''' tables. When tbDef is given, its PropertyName and Datatype rows create the columns up
        ''' front, and only those names are filled from streams.
        ''' </summary>
        Public Function ExtractStreamColumns(ByVal tbDef As Table) As Table
            Dim ColIndex As Integer
            Dim tb As New Table
            tb.m_IsExtractedStreamTable = True
            ' Rows are added before any column exists, sized to BaseRowCount, so row i of the
            ' result corresponds to stored row i of this table.
            tb.Rows.Add(m_T.BaseRowCount)
            If Not tbDef Is Nothing Then
                For RowIndex As Integer = 0 To tbDef.RowCount - 1
                    Dim PropName As String = CType(tbDef.GetValue(RowIndex, "PropertyName"), String)
                    Dim DateType As DataTypeEnum = DatatypeFromPropertyType(CType(tbDef.GetValue(RowIndex, "Datatype"), Integer))
                    tb.Columns.Add(PropName, DateType)
                Next
            End If
            For ColIndex = 0 To m_T.ColumnCount - 1
                ' Both comparisons ignore case, so "Stream_Data" qualifies. A stream-named column
                ' that is not a byte array is copied as an ordinary column.
                If m_T.Columns(ColIndex).Name.StartsWith("stream_", StringComparison.InvariantCultureIgnoreCase) OrElse String.Equals(m_T.Columns(ColIndex).Name, "itempropertystream_values", StringComparison.InvariantCultureIgnoreCase) Then
                    If m_T.Columns(ColIndex).DataType = DataTypeEnum.tByteArray Then
                        ExtractStreamColumn(tb, ColIndex, (Not tbDef Is Nothing))
                    Else
                        AddNormalColumn(tb, ColIndex)
                    End If
                Else
                    AddNormalColumn(tb, ColIndex)
                End If
            Next
            Return (tb)
        End Function

        ''' <summary>
        ''' Copies source column Index, including its IDColumn flag and its full storage array, into
        ''' tb.
        ''' </summary>
        Private Sub AddNormalColumn(ByVal tb As Table, ByVal Index As Integer)
            Dim ColIndex As Integer
            ' If tb already has a column with this name, the new column is added under a temporary
            ' unique name such as "Title..3" for index 3. The map entry is then pointed back at
            ' the original name, so the name now resolves to the newly added column.
            If tb.Columns(m_T.Columns(Index).Name) Then
                Dim Col As Column = tb.Columns.Add(m_T.Columns(Index).Name + ".." + CStr(Index), m_T.Columns(Index).DataType)
                tb.Columns.m_HT.Remove(Col.m_Name)
                Col.m_Name = m_T.Columns(Index).Name
                tb.Columns.m_HT(Col.m_Name) = Col
            Else
                tb.Columns.Add(m_T.Columns(Index).Name, m_T.Columns(Index).DataType)
            End If
            ' Looked up by name after the rename, so this is the index of the column just added,
            ' not of an earlier one with the same name.
            ColIndex = tb.Columns.Column(m_T.Columns(Index).Name).Index
            tb.m_T.Columns(ColIndex).IDColumn = m_T.Columns(Index).IDColumn
            Select Case m_T.Columns(Index).DataType
                Case DataTypeEnum.tBoolean
                    ' Allocates an array with the same upper bound as the source storage and
                    ' copies the whole array. That length can exceed BaseRowCount, and tb's own
                    ' storage for the column is replaced.
                    tb.m_T.Columns(ColIndex).Storage.Booleans = New Boolean(m_T.Columns(Index).Storage.Booleans.GetUpperBound(0)) {}
                    Array.Copy(m_T.Columns(Index).Storage.Booleans, tb.m_T.Columns(ColIndex).Storage.Booleans, m_T.Columns(Index).Storage.Booleans.Length)
                Case DataTypeEnum.tByte
                    tb.m_T.Columns(ColIndex).Storage.Bytes = New Byte(m_T.Columns(Index).Storage.Bytes.GetUpperBound(0)) {}
                    Array.Copy(m_T.Columns(Index).Storage.Bytes, tb.m_T.Columns(ColIndex).Storage.Bytes, m_T.Columns(Index).Storage.Bytes.Length)
                Case DataTypeEnum.tByteArray
                    tb.m_T.Columns(ColIndex).Storage.ByteArrays = New Object(m_T.Columns(Index).Storage.ByteArrays.GetUpperBound(0)) {}
                    Array.Copy(m_T.Columns(Index).Storage.ByteArrays, tb.m_T.Columns(ColIndex).Storage.ByteArrays, m_T.Columns(Index).Storage.ByteArrays.Length)
                Case DataTypeEnum.tDate
                    tb.m_T.Columns(ColIndex).Storage.Dates = New DateTime(m_T.Columns(Index).Storage.Dates.GetUpperBound(0)) {}
                    Array.Copy(m_T.Columns(Index).Storage.Dates, tb.m_T.Columns(ColIndex).Storage.Dates, m_T.Columns(Index).Storage.Dates.Length)
                Case DataTypeEnum.tDecimal
                    tb.m_T.Columns(ColIndex).Storage.Decimals = New Decimal(m_T.Columns(Index).Storage.Decimals.GetUpperBound(0)) {}
                    Array.Copy(m_T.Columns(Index).Storage.Decimals, tb.m_T.Columns(ColIndex).Storage.Decimals, m_T.Columns(Index).Storage.Decimals.Length)
                Case DataTypeEnum.tDouble
                    tb.m_T.Columns(ColIndex).Storage.Doubles = New Double(m_T.Columns(Index).Storage.Doubles.GetUpperBound(0)) {}
                    Array.Copy(m_T.Columns(Index).Storage.Doubles, tb.m_T.Columns(ColIndex).Storage.Doubles, m_T.Columns(Index).Storage.Doubles.Length)
                Case DataTypeEnum.tInteger
                    tb.m_T.Columns(ColIndex).Storage.Integers = New Int32(m_T.Columns(Index).Storage.Integers.GetUpperBound(0)) {}
                    Array.Copy(m_T.Columns(Index).Storage.Integers, tb.m_T.Columns(ColIndex).Storage.Integers, m_T.Columns(Index).Storage.Integers.Length)
                Case DataTypeEnum.tLong
                    tb.m_T.Columns(ColIndex).Storage.Longs = New Int64(m_T.Columns(Index).Storage.Longs.GetUpperBound(0)) {}
                    Array.Copy(m_T.Columns(Index).Storage.Longs, tb.m_T.Columns(ColIndex).Storage.Longs, m_T.Columns(Index).Storage.Longs.Length)
                Case DataTypeEnum.tShort
                    tb.m_T.Columns(ColIndex).Storage.Shorts = New Int16(m_T.Columns(Index).Storage.Shorts.GetUpperBound(0)) {}
                    Array.Copy(m_T.Columns(Index).Storage.Shorts, tb.m_T.Columns(ColIndex).Storage.Shorts, m_T.Columns(Index).Storage.Shorts.Length)
                Case DataTypeEnum.tString, DataTypeEnum.tString
                    tb.m_T.Columns(ColIndex).Storage.Strings = New String(m_T.Columns(Index).Storage.Strings.GetUpperBound(0)) {}
                    Array.Copy(m_T.Columns(Index).Storage.Strings, tb.m_T.Columns(ColIndex).Storage.Strings, m_T.Columns(Index).Storage.Strings.Length)
            End Select
        End Sub

        ''' <summary>
        ''' Unpacks the byte-array column Index for every stored row into columns of tb, writing at
        ''' the same row number. In NameStrict mode, only properties that already exist as columns
        ''' in tb are written.
        ''' </summary>
        Private Sub ExtractStreamColumn(ByVal tb As Table, ByVal Index As Integer, ByVal NameStrict As Boolean)
            Dim RowIndex As Integer
            Dim t As Table
            Dim B() As Byte
            Dim ColIndex As Integer
            Dim i As Integer = 0
            For RowIndex = 0 To m_T.BaseRowCount - 1
                ' Rows whose blob is Nothing or empty are skipped and keep tb's defaults.
                B = CType(m_T.Columns(Index).Storage.ByteArrays(RowIndex), Byte())
                If Not (B Is Nothing) Then
                    If (B.Length > 0) Then
                        t = New Table
                        Dim MemoryStream As New MemoryStream(B)
                        Dim Reader As New BinaryReader(MemoryStream)
                        ' Skips the 4-byte prefix of the stream-row layout from GetStreamRowBytes.
                        ' A malformed blob makes CreateFromBinaryReader throw, which propagates
                        ' out of ExtractStreamColumns.
                        Reader.ReadInt32()
                        t.CreateFromBinaryReader(Reader)
                        Reader.Close()
                        MemoryStream.Close()
                        ' Only nested tables with exactly one row are used; blobs with zero or
                        ' several rows contribute nothing.
                        If t.RowCount = 1 Then
                            For ColIndex = 0 To t.Columns.Count - 1
                                If NameStrict Then
                                    If tb.Columns(t.Columns.Column(ColIndex).Name) Then
                                        tb.SetValue(RowIndex, t.Columns.Column(ColIndex).Name, t.GetValue(0, ColIndex))
                                    End If
                                Else
                                    ' A property is added as a column the first time any row
                                    ' carries it. Its IDColumn flag comes from the nested table,
                                    ' and it is marked IsExtractedStream. Rows without that
                                    ' property keep the column's default.
                                    If Not tb.Columns(t.Columns.Column(ColIndex).Name) Then
                                        tb.Columns.Add(t.Columns.Column(ColIndex).Name, t.Columns.Column(ColIndex).DataType)
                                        tb.m_T.Columns(tb.Columns.Column(t.Columns.Column(ColIndex).Name).Index).IDColumn = t.Columns.Column(ColIndex).IDColumn
                                        tb.m_T.Columns(tb.Columns.Column(t.Columns.Column(ColIndex).Name).Index).IsExtractedStream = True
                                    End If
                                    tb.SetValue(RowIndex, t.Columns.Column(ColIndex).Name, t.GetValue(0, ColIndex))
                                End If
                            Next
                            i += 1
                        End If
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Rebuilds the name-to-Column map from m_T.Columns. Each Column records its position in
        ''' m_Index, so name lookups resolve to storage indices.
        ''' </summary>
        Private Sub AddCols()
            Dim I As Integer
            m_Columns.m_HT.Clear()
            For I = 0 To m_T.ColumnCount - 1
                Dim nCol As Column = New Column(m_Columns)
                nCol.m_Index = I
                nCol.m_Name = m_T.Columns(I).Name
                ' Duplicate names get the first free numeric suffix. For example, three columns
                ' named "Name" map as "Name", "Name(1)" and "Name(2)"; m_Name keeps the unsuffixed
                ' name.
                If Not (m_Columns.m_HT.ContainsKey(nCol.Name)) Then
                    m_Columns.m_HT.Add(nCol.Name, nCol)
                Else
                    Dim x As Integer = 1
                    Dim ColName As String = nCol.Name
                    Do While (m_Columns(ColName & "(" & x & ")"))
                        x = x + 1
                    Loop
                    m_Columns.m_HT.Add(ColName & "(" & x & ")", nCol)
                End If
            Next
        End Sub

        ''' <summary>
        ''' DoSorting can move the current row index while rebuilding the order, so the old index is
        ''' captured first and the event is raised only if it changed.
        ''' </summary>
        Friend Sub Sort()
            Dim OldIndex As Integer = m_T.CurrentRowIndex
            m_T.DoSorting()
            If m_T.CurrentRowIndex <> OldIndex Then
                RaiseEvent CurrentRowIndexChanged(m_T.CurrentRowIndex, OldIndex)
            End If
        End Sub

        ''' <summary>
        ''' Deep-copies through a binary round trip. The copy gets whatever WriteToBinaryWriter
        ''' writes, but not event handlers, RaiseValueChanged or IsExtractedStreamTable, which start
        ''' at their new-Table values.
        ''' </summary>
        Public Function Clone() As Table
            Dim B() As Byte = GetBytes()
            Dim TB As New Table
            TB.SetBytes(B)
            Return (TB)
        End Function

        ''' <summary>
        ''' Returns a table with this table's column definitions and no rows added.
        ''' </summary>
        Public Function GetTableDefinition() As Table

            Dim TB As New Table
            ' Array.Clone copies the array shallowly, so anything the elements refer to is shared
            ' with this table rather than duplicated.
            TB.m_T.Columns = CType(m_T.Columns.Clone(), ColumnStructure())
            ' ColumnCount is set before AddCols because AddCols loops up to m_T.ColumnCount.
            TB.m_T.ColumnCount = Me.Columns.Count
            TB.AddCols()
            GetTableDefinition = TB
        End Function

        ''' <summary>
        ''' Resets columns, sort fields and current row to the same empty state as the constructor,
        ''' without raising CurrentRowIndexChanged. m_Rows and m_Filters are not recreated.
        ''' </summary>
        Public Sub Clear()
            m_T = New TableStructure
            m_Columns = New Columns(Me)
            m_SortIndices = New SortIndexes(Me)
            ReDim m_T.Columns(-1)
            ReDim m_T.SortFields(-1)
            m_T.CurrentRowIndex = -1
        End Sub

        ''' <summary>
        ''' RowIndex is a view index and is mapped through SortOrder to the stored row. For example,
        ''' with SortOrder = {2,0,1}, DeleteRow(0) removes base row 2. No range check is done here.
        ''' </summary>
        Public Sub DeleteRow(ByVal RowIndex As Integer)
            m_T.RemoveRow(m_T.SortOrder(RowIndex))
        End Sub

        Public Sub SetValue(ByVal RowIndex As Integer, ByVal ColumnName As String, ByVal Value As Object)
            SetValue(RowIndex, Me.Columns.Column(ColumnName).m_Index, Value)
        End Sub

        ''' <summary>
        ''' Writes into the stored row that view row RowIndex maps to, converting Value to the
        ''' column type. Any dependent child columns are then recomputed for that row, and Changed
        ''' is raised if enabled.
        ''' </summary>
        Public Sub SetValue(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer, ByVal Value As Object)

            If RowIndex < 0 OrElse RowIndex >= m_T.RowCount Then Throw New ArgumentException("Invalid RowIndex")
            If ColumnIndex < 0 OrElse ColumnIndex >= m_T.ColumnCount Then Throw New ArgumentException("Invalid ColumnIndex")
            With m_T.Columns(ColumnIndex)
                Select Case .DataType
                    Case DataTypeEnum.tString, DataTypeEnum.tString
                        ' A failed conversion stores the fallback instead of throwing. For
                        ' example, for an integer column "12" stores 12 and "x" stores 0. A
                        ' Nothing string value converts without error and is stored as Nothing.
                        Try : .Storage.Strings(m_T.SortOrder(RowIndex)) = CType(Value, String) : Catch : .Storage.Strings(m_T.SortOrder(RowIndex)) = "" : End Try
                    Case DataTypeEnum.tLong
                        Try : .Storage.Longs(m_T.SortOrder(RowIndex)) = CType(Value, Int64) : Catch : .Storage.Longs(m_T.SortOrder(RowIndex)) = 0 : End Try
                    Case DataTypeEnum.tInteger
                        Try : .Storage.Integers(m_T.SortOrder(RowIndex)) = CType(Value, Int32) : Catch : .Storage.Integers(m_T.SortOrder(RowIndex)) = 0 : End Try
                    Case DataTypeEnum.tShort
                        Try : .Storage.Shorts(m_T.SortOrder(RowIndex)) = CType(Value, Int16) : Catch : .Storage.Shorts(m_T.SortOrder(RowIndex)) = 0 : End Try
                    Case DataTypeEnum.tByte
                        Try : .Storage.Bytes(m_T.SortOrder(RowIndex)) = CType(Value, Byte) : Catch : .Storage.Bytes(m_T.SortOrder(RowIndex)) = 0 : End Try
                    Case DataTypeEnum.tBoolean
                        ' The Boolean fallback is True, not False as in GetTypeSpecificValue.
                        Try : .Storage.Booleans(m_T.SortOrder(RowIndex)) = CType(Value, Boolean) : Catch : .Storage.Booleans(m_T.SortOrder(RowIndex)) = True : End Try
                    Case DataTypeEnum.tDouble
                        Try : .Storage.Doubles(m_T.SortOrder(RowIndex)) = CType(Value, Double) : Catch : .Storage.Doubles(m_T.SortOrder(RowIndex)) = 0 : End Try
                    Case DataTypeEnum.tDecimal
                        Try : .Storage.Decimals(m_T.SortOrder(RowIndex)) = CType(Value, Decimal) : Catch : .Storage.Decimals(m_T.SortOrder(RowIndex)) = 0 : End Try
                    Case DataTypeEnum.tDate
                        ' Non-dates, including Nothing and unparseable strings, store the default
                        ' DateTime.
                        If IsDate(Value) Then
                            .Storage.Dates(m_T.SortOrder(RowIndex)) = CType(Value, DateTime)
                        Else
                            .Storage.Dates(m_T.SortOrder(RowIndex)) = Nothing
                        End If
                    Case DataTypeEnum.tByteArray
                        Try : .Storage.ByteArrays(m_T.SortOrder(RowIndex)) = CType(Value, Byte()) : Catch : Dim B() As Byte = {} : .Storage.ByteArrays(m_T.SortOrder(RowIndex)) = B : End Try
                End Select
                If .ChildCount > 0 Then
                    Dim X As Integer
                    For X = 0 To .ChildCount - 1
                        m_T.TranslateColumn(.Children(X), m_T.SortOrder(RowIndex), m_T.SortOrder(RowIndex))
                    Next
                End If
                ' RowIndex here is the view index, not the base index.
                If m_RaiseValueChanged Then RaiseEvent Changed(RowIndex, ColumnIndex)
            End With
        End Sub

        Public Function GetValue(ByVal RowIndex As Integer, ByVal ColumnName As String) As Object
            If Not (Columns(ColumnName)) Then Throw New ArgumentException("column doesn't exist: " + ColumnName)
            Return (GetValue(RowIndex, Columns.Column(ColumnName).m_Index))
        End Function

        ''' <summary>
        ''' Returns the raw stored value for view row RowIndex, boxed as Object.
        ''' </summary>
        Public Function GetValue(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer) As Object
            If RowIndex < 0 OrElse RowIndex >= m_T.RowCount Then Throw New ArgumentException("Invalid RowIndex")
            If ColumnIndex < 0 OrElse ColumnIndex >= m_T.ColumnCount Then Throw New ArgumentException("Invalid ColumnIndex")
            ' For an asynchronous column whose row is not yet marked translated, a Translator is
            ' started for just that row. This method does not wait for it; the return reads
            ' whatever storage holds at that moment.
            If m_T.Columns(ColumnIndex).Asynchronous AndAlso m_T.Columns(ColumnIndex).Storage.IsTranslated(m_T.SortOrder(RowIndex)) = 0 Then
                Dim T As New Translator(m_T.Columns, ColumnIndex, m_T.SortOrder(RowIndex), m_T.SortOrder(RowIndex))
                T.Start()
            End If
            With m_T.Columns(ColumnIndex)
                Select Case .DataType
                    Case DataTypeEnum.tString, DataTypeEnum.tString
                        Return (.Storage.Strings(m_T.SortOrder(RowIndex)))
                    Case DataTypeEnum.tLong
                        Return (.Storage.Longs(m_T.SortOrder(RowIndex)))
                    Case DataTypeEnum.tInteger
                        Return (.Storage.Integers(m_T.SortOrder(RowIndex)))
                    Case DataTypeEnum.tShort
                        Return (.Storage.Shorts(m_T.SortOrder(RowIndex)))
                    Case DataTypeEnum.tByte
                        Return (.Storage.Bytes(m_T.SortOrder(RowIndex)))
                    Case DataTypeEnum.tBoolean
                        Return (.Storage.Booleans(m_T.SortOrder(RowIndex)))
                    Case DataTypeEnum.tDouble
                        Return (.Storage.Doubles(m_T.SortOrder(RowIndex)))
                    Case DataTypeEnum.tDecimal
                        Return (.Storage.Decimals(m_T.SortOrder(RowIndex)))
                    Case DataTypeEnum.tDate
                        Return (.Storage.Dates(m_T.SortOrder(RowIndex)))
                    Case DataTypeEnum.tByteArray
                        Return (.Storage.ByteArrays(m_T.SortOrder(RowIndex)))
                End Select
            End With
            ' Reached only for a data type not handled above.
            Return (Nothing)
        End Function

        ''' <summary>
        ''' Reads from the current row, so CurrentRowIndex must have been set to a valid view index
        ''' first.
        ''' </summary>
        Public Function GetValue(ByVal ColumnName As String) As Object
            If Not (Columns(ColumnName)) Then Throw New ArgumentException("column doesn't exist: " + ColumnName)
            If m_T.CurrentRowIndex >= 0 AndAlso m_T.CurrentRowIndex < m_T.RowCount Then
                Return (GetValue(m_T.CurrentRowIndex, ColumnName))
            Else
                Throw New ArgumentException("Invalid RowIndex")
            End If
        End Function

        Public Function GetDisplayValue(ByVal RowIndex As Integer, ByVal ColumnName As String) As String
            If Not (Columns(ColumnName)) Then Throw New ArgumentException("column doesn't exist: " + ColumnName)
            Return (GetDisplayValue(RowIndex, Columns.Column(ColumnName).m_Index))
        End Function

        ''' <summary>
        ''' Like GetValue, but returns text. Numbers, Booleans and dates go through Format with the
        ''' column's ValueFormat, strings are returned unformatted, and byte arrays always show as
        ''' "[Binary]".
        ''' </summary>
        Public Function GetDisplayValue(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer) As String
            If RowIndex < 0 OrElse RowIndex >= m_T.RowCount Then Throw New ArgumentException("Invalid RowIndex")
            If ColumnIndex < 0 OrElse ColumnIndex >= m_T.ColumnCount Then Throw New ArgumentException("Invalid ColumnIndex")
            If m_T.Columns(ColumnIndex).Asynchronous AndAlso m_T.Columns(ColumnIndex).Storage.IsTranslated(m_T.SortOrder(RowIndex)) = 0 Then
                Dim T As New Translator(m_T.Columns, ColumnIndex, m_T.SortOrder(RowIndex), m_T.SortOrder(RowIndex))
                T.Start()
            End If
            With m_T.Columns(ColumnIndex)
                Select Case .DataType
                    Case DataTypeEnum.tString, DataTypeEnum.tString
                        Return (.Storage.Strings(m_T.SortOrder(RowIndex)))
                    Case DataTypeEnum.tLong
                        Return (Format(.Storage.Longs(m_T.SortOrder(RowIndex)), .ValueFormat))
                    Case DataTypeEnum.tInteger
                        Return (Format(.Storage.Integers(m_T.SortOrder(RowIndex)), .ValueFormat))
                    Case DataTypeEnum.tShort
                        Return (Format(.Storage.Shorts(m_T.SortOrder(RowIndex)), .ValueFormat))
                    Case DataTypeEnum.tByte
                        Return (Format(.Storage.Bytes(m_T.SortOrder(RowIndex)), .ValueFormat))
                    Case DataTypeEnum.tBoolean
                        Return (Format(.Storage.Booleans(m_T.SortOrder(RowIndex)), .ValueFormat))
                    Case DataTypeEnum.tDouble
                        Return (Format(.Storage.Doubles(m_T.SortOrder(RowIndex)), .ValueFormat))
                    Case DataTypeEnum.tDecimal
                        Return (Format(.Storage.Decimals(m_T.SortOrder(RowIndex)), .ValueFormat))
                    Case DataTypeEnum.tDate
                        Return (Format(.Storage.Dates(m_T.SortOrder(RowIndex)), .ValueFormat))
                    Case DataTypeEnum.tByteArray
                        Return ("[Binary]")
                End Select
            End With
            ' Reached only for a data type not handled above.
            Return ("")
        End Function

    End Class

End Namespace
