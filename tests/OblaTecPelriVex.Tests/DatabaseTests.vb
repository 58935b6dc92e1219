''' <summary>
''' Database: version comparison, the mapping of database types to stream types, and values
''' written by type and read back from a stream.
''' </summary>
Public Class DatabaseTests

    <Fact>
    Public Sub CompareVersions_ComparesSegmentsAsNumbers()
        ' Segments compare as numbers, so 2 < 10 puts "1.2" before "1.10", the reverse of text
        ' order.
        Assert.True(Database.CompareVersions("1.2", "1.10") < 0)
        Assert.True(Database.CompareVersions("2.0", "1.99") > 0)
        Assert.Equal(0, Database.CompareVersions("4.0.9", "4.0.9"))
    End Sub

    <Fact>
    Public Sub CompareVersions_MissingSegmentsCountAsZero()
        ' A missing segment counts as 0: "1.2" equals "1.2.0", but is less than "1.2.1" because 0
        ' < 1.
        Assert.Equal(0, Database.CompareVersions("1.2", "1.2.0"))
        Assert.True(Database.CompareVersions("1.2", "1.2.1") < 0)
        Assert.True(Database.CompareVersions("1.2.1", "1.2") > 0)
    End Sub

    <Fact>
    Public Sub CompareVersions_NonNumericSegmentsCompareAsText()
        ' Segments that are not numbers fall back to text order, so "b" is greater than "a".
        Assert.True(Database.CompareVersions("1.b", "1.a") > 0)
        Assert.True(Database.CompareVersions("1.a", "1.b") < 0)
    End Sub

    ''' <summary>
    ''' Upper-case "BIGINT" still maps to tLong. A varchar named "OrderGUID" becomes tUniqueID, but
    ''' "OrderGuids" stays tString, and an unlisted backend name such as "geometry" also gives
    ''' tString.
    ''' </summary>
    <Theory>
    <InlineData("OrderGUID", "varchar", DataTypeEnum.tUniqueID)>
    <InlineData("OrderGuids", "varchar", DataTypeEnum.tString)>
    <InlineData("Item_ID", "BIGINT", DataTypeEnum.tLong)>
    <InlineData("Count", "integer", DataTypeEnum.tInteger)>
    <InlineData("Amount", "money", DataTypeEnum.tDecimal)>
    <InlineData("Data", "longvarbinary", DataTypeEnum.tByteArray)>
    <InlineData("Item_Guid", "uniqueidentifier", DataTypeEnum.tUniqueID)>
    <InlineData("Whatever", "geometry", DataTypeEnum.tString)>
    Public Sub DatabaseTypeToDataType_MapsBackendNames(fieldName As String, backendName As String, expected As DataTypeEnum)
        ' GetType(Object) gives no hint, so only the field and backend names decide.
        Assert.Equal(expected, Database.DatabaseTypeToDataType(fieldName, GetType(Object), backendName))
    End Sub

    <Fact>
    Public Sub DatabaseTypeToDataType_TimestampAndUnknownTypeFollowTheNetType()
        ' For "timestamp" and for unknown backend names the .NET type decides: DateTime gives
        ' tDate, Byte() gives tByteArray, Boolean gives tBoolean.
        Assert.Equal(DataTypeEnum.tDate, Database.DatabaseTypeToDataType("d", GetType(DateTime), "timestamp"))
        Assert.Equal(DataTypeEnum.tByteArray, Database.DatabaseTypeToDataType("d", GetType(Byte()), "timestamp"))
        Assert.Equal(DataTypeEnum.tBoolean, Database.DatabaseTypeToDataType("b", GetType(Boolean), "unknown type"))
        Assert.Equal(DataTypeEnum.tByteArray, Database.DatabaseTypeToDataType("b", GetType(Byte()), "unknown type"))
    End Sub

    <Fact>
    Public Sub GetStreamProperties_ReadsTheFirstRowOfWhatWriteTypeSpecificWrote()
        Dim types() As DataTypeEnum = {DataTypeEnum.tLong, DataTypeEnum.tString, DataTypeEnum.tDate, DataTypeEnum.tByteArray, DataTypeEnum.tDecimal, DataTypeEnum.tBoolean}
        Dim names() As String = {"Id", "Name", "When", "Data", "Amount", "Flag"}
        ' The NUL character in the first row's string is expected to come back removed, as "ab".
        Dim row1() As Object = {42L, "a" & Chr(0) & "b", New DateTime(2024, 1, 2, 3, 4, 5), New Byte() {1, 2}, 12.5D, True}
        Dim row2() As Object = {7L, "second", DBNull.Value, DBNull.Value, 0D, False}
        Dim ms As New MemoryStream()
        Dim bw As New BinaryWriter(ms)
        ' Stream layout: an Int32 0, the row count, the field count, a name and type byte per
        ' field, then the values, both rows of a field before the next field.
        bw.Write(0)
        bw.Write(2)
        bw.Write(names.Length)
        For i As Integer = 0 To names.Length - 1
            bw.Write(names(i))
            bw.Write(CByte(types(i)))
        Next
        For i As Integer = 0 To names.Length - 1
            Database.WriteTypeSpecific(types(i), row1(i), bw)
            Database.WriteTypeSpecific(types(i), row2(i), bw)
        Next

        ' Only first-row values end up in the table, keyed by field name; to reach them the reader
        ' has to pass over each field's second-row value.
        Dim props As Hashtable = Database.GetStreamProperties(ms.ToArray())

        Assert.Equal(42L, props("Id"))
        Assert.Equal("ab", props("Name"))
        Assert.Equal(New DateTime(2024, 1, 2, 3, 4, 5), props("When"))
        Assert.Equal(New Byte() {1, 2}, CType(props("Data"), Byte()))
        Assert.Equal(12.5D, props("Amount"))
        Assert.Equal(True, props("Flag"))
    End Sub

    <Fact>
    Public Sub GetStreamProperties_LeavesOutMissingDatesAndEmptyBinaries()
        Dim ms As New MemoryStream()
        Dim bw As New BinaryWriter(ms)
        bw.Write(0)
        bw.Write(1)
        bw.Write(3)
        bw.Write("When") : bw.Write(CByte(DataTypeEnum.tDate))
        bw.Write("Data") : bw.Write(CByte(DataTypeEnum.tByteArray))
        bw.Write("Name") : bw.Write(CByte(DataTypeEnum.tString))
        ' A DBNull date and a DBNull byte array leave no key at all, while a DBNull string comes
        ' back as "".
        Database.WriteTypeSpecific(DataTypeEnum.tDate, DBNull.Value, bw)
        Database.WriteTypeSpecific(DataTypeEnum.tByteArray, DBNull.Value, bw)
        Database.WriteTypeSpecific(DataTypeEnum.tString, DBNull.Value, bw)

        Dim props As Hashtable = Database.GetStreamProperties(ms.ToArray())

        Assert.False(props.ContainsKey("When"))
        Assert.False(props.ContainsKey("Data"))
        Assert.Equal("", props("Name"))
    End Sub

    <Fact>
    Public Sub ToSQLString_RendersLiteralsByType()
        ' Quotes are doubled, DBNull becomes NULL, bytes become 0x plus two upper-case hex digits
        ' each (1 gives 01, 171 gives AB), dates use the ODBC ts escape with a trailing space, and
        ' a zero-tick DateTime becomes NULL.
        Assert.Equal("it''s", Database.ToSQLString("it's", DataTypeEnum.tString))
        Assert.Equal("NULL", Database.ToSQLString(DBNull.Value, DataTypeEnum.tString))
        Assert.Equal("0x01AB", Database.ToSQLString(New Byte() {1, 171}, DataTypeEnum.tByteArray))
        Assert.Equal("{ ts '2024-01-02 03:04:05' } ", Database.ToSQLString(New DateTime(2024, 1, 2, 3, 4, 5), DataTypeEnum.tDate))
        Assert.Equal("NULL", Database.ToSQLString(New DateTime(0), DataTypeEnum.tDate))
    End Sub
End Class
