' Converts values between database column types, an internal type enumeration, a compact binary
' encoding and SQL literal text, and compares dotted version strings. WriteField maps a reader
' column's backend type name to the enumeration through DatabaseTypeToDataType, writes the
' prefixed name and a one-byte type code, then hands the value to WriteTypeSpecific.
' WriteTypeSpecific fixes a per-type encoding that GetStreamProperties reads back from a
' column-by-column buffer, keeping only each field's first-row value. ToSQLString and GetString
' both render a value as SQL text, but they differ in Boolean output and quote handling.
Imports System.Data
Imports System.IO
Imports System.Text
Imports System.Web
Imports OblaTec.BW2Global

Friend Class Database
    ''' <summary>
    ''' A one-character string holding the character with code 0. WriteTypeSpecific strips it from
    ''' string and unique-id values before writing them.
    ''' </summary>
    Friend Shared NullTerminatedString As String = Chr(0).ToString()

    ''' <summary>
    ''' Compares the dot-separated parts pairwise and returns the first non-zero result, so a
    ''' negative result means SolutionVersion is lower. Example: "1.10" against "1.9" compares 10
    ''' with 9 as integers and returns a positive value, where a plain string compare would call
    ''' "1.10" lower.
    ''' </summary>
    Public Shared Function CompareVersions(SolutionVersion As String, CompareToVersion As String) As Integer
        Dim sver() As String = Split(SolutionVersion, ".")
        Dim cver() As String = Split(CompareToVersion, ".")
        Const Equals = 0
        ' Only the parts both versions share are compared here. Surplus parts are handled after
        ' the loop.
        For n As Integer = 0 To System.Math.Min(sver.Length - 1, cver.Length - 1)
            Try
                '   Assemble numeric version numbers
                Dim sv As Integer = CType(sver(n), Integer)
                ' If either part is not numeric, the conversion throws InvalidCastException. The
                ' Catch then compares the two parts as strings, so "2b" against "2a" is still
                ' decided.
                Dim cv As Integer = sv.CompareTo(CType(cver(n), Integer))
                If cv <> Equals Then Return cv
            Catch ex As System.InvalidCastException
                '   Assemble final letter version
                Dim sv As String = sver(n)
                Dim cv As Integer = sv.CompareTo(cver(n))
                If cv <> Equals Then Return cv
            End Try
        Next
        If sver.Length < cver.Length Then
            '   Append as many zeroes as necessary (123.456 == 123.456.0.0.00000)
            For i As Integer = sver.Length To cver.Length - 1
                Dim comparedver As Integer = 0
                ' No Try here: a non-numeric surplus part raises InvalidCastException out of the
                ' method instead of falling back to a string compare.
                Dim cv As Integer = comparedver.CompareTo(CType(cver(i), Integer))
                If cv <> Equals Then Return cv
            Next
        ElseIf cver.Length < sver.Length Then
            '   Append as many as necessary 
            For i As Integer = cver.Length To sver.Length - 1
                Dim cv As Integer = CType(sver(i), Integer).CompareTo(0)
                If cv <> Equals Then Return cv
            Next
        End If
        Return Equals
    End Function

    ''' <summary>
    ''' Picks a DbType from the runtime type of the value. Nothing, and any type not listed, fall
    ''' through to DbType.Object.
    ''' </summary>
    Friend Shared Function ObjectToDatabaseType(ByVal data As Object) As DbType
        If TypeOf (data) Is String Then Return DbType.String
        If TypeOf (data) Is Integer Then Return DbType.Int32
        If TypeOf (data) Is Guid Then Return DbType.[Guid]
        If TypeOf (data) Is Double Then Return DbType.Double
        If TypeOf (data) Is Short Then Return DbType.Int16
        If TypeOf (data) Is Boolean Then Return DbType.Boolean
        ' Date and DateTime are the same type in Visual Basic, so this test must come first. A
        ' value whose time of day is exactly midnight maps to DbType.Date; any other time falls
        ' through to DbType.DateTime below.
        If TypeOf (data) Is Date AndAlso CDate(data).TimeOfDay = TimeSpan.Zero Then Return DbType.Date
        If TypeOf (data) Is DateTime Then Return DbType.DateTime
        If TypeOf (data) Is Byte() Then Return DbType.Binary

        Return DbType.[Object]
    End Function
    ''' <summary>
    ''' The match is exact and case-sensitive, and any unrecognised name becomes tString.
    ''' "timestamp" always maps to a byte array here, unlike the three-argument overload, which also
    ''' looks at the CLR type.
    ''' </summary>
    Friend Shared Function DatabaseTypeToDataType(ByVal BackendName As String) As Global.OblaTec.BW2Global.DataTypeEnum
        Select Case BackendName
            Case "bigint"
                Return Global.OblaTec.BW2Global.DataTypeEnum.tLong
            Case "int"
                Return Global.OblaTec.BW2Global.DataTypeEnum.tInteger
            Case "smallint"
                Return Global.OblaTec.BW2Global.DataTypeEnum.tShort
            Case "tinyint"
                Return Global.OblaTec.BW2Global.DataTypeEnum.tByte
            Case "bit"
                Return Global.OblaTec.BW2Global.DataTypeEnum.tBoolean
            Case "decimal", "numeric", "money", "smallmoney"
                Return Global.OblaTec.BW2Global.DataTypeEnum.tDecimal
            Case "float", "real"
                Return Global.OblaTec.BW2Global.DataTypeEnum.tDouble
            Case "date", "datetime", "smalldatetime"
                Return Global.OblaTec.BW2Global.DataTypeEnum.tDate
            Case "char", "varchar", "nchar", "nvarchar", "text", "ntext"
                Return Global.OblaTec.BW2Global.DataTypeEnum.tString
            Case "binary", "varbinary", "image", "timestamp"
                Return Global.OblaTec.BW2Global.DataTypeEnum.tByteArray
            Case "uniqueidentifier"
                Return Global.OblaTec.BW2Global.DataTypeEnum.tUniqueID
            Case Else
                Return Global.OblaTec.BW2Global.DataTypeEnum.tString
        End Select
    End Function

    ''' <summary>
    ''' Emits one self-describing field: the prefixed name as a length-prefixed string, the type
    ''' code as a single byte, then the value encoded by WriteTypeSpecific. It returns the type so
    ''' the caller knows which encoding was used.
    ''' </summary>
    Friend Shared Function WriteField(ByVal r As IDataReader, ByVal Index As Integer, ByVal bw As BinaryWriter, Optional NamePrefix As String = "") As OblaTec.BW2Global.DataTypeEnum
        Dim Type As Global.OblaTec.BW2Global.DataTypeEnum = DatabaseTypeToDataType(r.GetDataTypeName(Index))
        Dim FieldName As String = NamePrefix & r.GetName(Index)
        bw.Write(FieldName)
        ' The type code is narrowed to one byte. GetStreamProperties reads it back with ReadByte
        ' and casts it to the enumeration again.
        bw.Write(CType(Type, Byte))
        WriteTypeSpecific(Type, r(Index), bw)
        Return Type
    End Function

    ''' <summary>
    ''' Each numeric branch writes a fixed-width value. DBNull and failed conversions leave the
    ''' local at its default, so a null integer is written as 0 and a null Boolean as False, and the
    ''' reader cannot tell them apart from real zeros.
    ''' </summary>
    Friend Shared Sub WriteTypeSpecific(ByVal DataType As Global.OblaTec.BW2Global.DataTypeEnum, ByVal Value As Object, ByVal bw As BinaryWriter)
        Select Case DataType
            Case Global.OblaTec.BW2Global.DataTypeEnum.tLong
                Dim l As Long
                If TypeOf (Value) IsNot DBNull Then
                    Try
                        ' Conversion errors such as overflow are swallowed, leaving l at 0.
                        l = CType(Value, Long)
                    Catch
                    End Try
                End If
                bw.Write(l)
            Case Global.OblaTec.BW2Global.DataTypeEnum.tInteger
                Dim l As Integer
                If TypeOf (Value) IsNot DBNull Then
                    Try
                        l = CType(Value, Integer)
                    Catch
                    End Try
                End If
                bw.Write(l)
            Case Global.OblaTec.BW2Global.DataTypeEnum.tShort
                Dim l As Short
                If TypeOf (Value) IsNot DBNull Then
                    Try
                        l = CType(Value, Short)
                    Catch
                    End Try
                End If
                bw.Write(l)
            Case Global.OblaTec.BW2Global.DataTypeEnum.tByte
                Dim l As Byte
                If TypeOf (Value) IsNot DBNull Then
                    Try
                        l = CType(Value, Byte)
                    Catch
                    End Try
                End If
                bw.Write(l)
            Case Global.OblaTec.BW2Global.DataTypeEnum.tBoolean
                Dim l As Boolean = False
                If TypeOf (Value) IsNot DBNull Then
                    Try
                        l = CType(Value, Boolean)
                    Catch
                    End Try
                End If
                bw.Write(l)
            Case Global.OblaTec.BW2Global.DataTypeEnum.tDecimal
                Dim l As Decimal
                If TypeOf (Value) IsNot DBNull Then
                    Try
                        l = CType(Value, Decimal)
                    Catch
                    End Try
                End If
                bw.Write(l)
            Case Global.OblaTec.BW2Global.DataTypeEnum.tDouble
                Dim l As Double
                If TypeOf (Value) IsNot DBNull Then
                    Try
                        l = CType(Value, Double)
                    Catch
                    End Try
                End If
                bw.Write(l)
            Case Global.OblaTec.BW2Global.DataTypeEnum.tDate
                ' IsDate accepts Date values and strings that parse as dates. A date is stored as
                ' its Ticks count. Anything else is stored as -1, which GetStreamProperties treats
                ' as "no value".
                If IsDate(Value) Then
                    Dim d = CDate(Value)
                    bw.Write(d.Ticks)
                Else
                    bw.Write(CType(-1, Long))
                End If
            Case Global.OblaTec.BW2Global.DataTypeEnum.tString
                ' Nothing and DBNull both become an empty string, because BinaryWriter cannot
                ' write a null string.
                Dim l As String = ""
                If Not Value Is Nothing Then
                    If TypeOf (Value) IsNot DBNull Then
                        Try
                            l = Value.ToString()
                            ' Character-0 characters are removed so the written text holds none of
                            ' them.
                            If l.Length > 0 Then l = Replace(l, NullTerminatedString, "")
                        Catch
                        End Try
                    End If
                End If
                bw.Write(l)
            Case Global.OblaTec.BW2Global.DataTypeEnum.tUniqueID
                Dim l As String = ""
                If Not Value Is Nothing Then
                    If TypeOf (Value) IsNot DBNull Then
                        Try
                            ' Unique ids are lowercased, so the same GUID always produces the same
                            ' text whatever its source casing.
                            l = LCase(Value.ToString())
                            If l.Length > 0 Then l = Replace(l, NullTerminatedString, "")
                        Catch
                        End Try
                    End If
                End If
                bw.Write(l)
            Case Global.OblaTec.BW2Global.DataTypeEnum.tByteArray
                Dim l As Byte() = Nothing
                If TypeOf (Value) IsNot DBNull Then
                    Try
                        l = CType(Value, Byte())
                    Catch
                    End Try
                End If
                ' A null array is written as length 0 with no bytes, the same as an empty array.
                ' GetStreamProperties treats both as no value.
                If l Is Nothing Then
                    bw.Write(0)
                Else
                    bw.Write(l.Length)
                    If l.Length > 0 Then
                        If TypeOf bw.BaseStream Is MemoryStream Then
                            '   Memory streams are used primarily for Query results. This code prevents odd memory allocations
                            Dim ms = CType(bw.BaseStream, MemoryStream)
                            ' The MemoryStream is grown ahead of time when fewer than 100000 bytes
                            ' of headroom would remain after this array. Example: capacity
                            ' 1000000, position 950000, array 60000 gives 950000+60000+100000 =
                            ' 1110000, which is over capacity, so the capacity becomes
                            ' 1000000+10000000+60000 = 11060000.
                            If (ms.Position + l.Length + 100000) > ms.Capacity Then ms.Capacity += 10000000 + l.Length
                        End If
                        bw.Write(l)
                    End If
                End If
            Case Else
                ' Any other type code is written as the value's text, or as an empty string for
                ' DBNull.
                Dim l As String = ""
                If TypeOf (Value) IsNot DBNull Then
                    Try
                        l = Value.ToString()
                    Catch
                    End Try
                End If
                bw.Write(l)
        End Select
    End Sub
    ''' <summary>
    ''' Produces the literal text for a value in a SQL statement. DBNull becomes NULL, and strings
    ''' come back with quotes doubled but not wrapped, so the caller must add the surrounding
    ''' quotes.
    ''' </summary>
    Public Shared Function ToSQLString(ByVal Value As Object, ByVal DataType As Global.OblaTec.BW2Global.DataTypeEnum) As String
        Dim fieldValue As String
        If Value Is DBNull.Value Then
            Return "NULL"
        End If
        Select Case DataType
            Case Global.OblaTec.BW2Global.DataTypeEnum.tBoolean
                ' Converting True to Integer in Visual Basic gives -1, so True renders as "-1"
                ' here, whereas GetString renders it as "1".
                fieldValue = CType(CBool(Value), Integer).ToString
            Case Global.OblaTec.BW2Global.DataTypeEnum.tDate
                If IsDate(Value) Then
                    Dim d = CDate(Value)
                    ' A zero-tick date (the default DateTime) is treated as NULL. Other dates
                    ' become an ODBC timestamp escape with whole seconds only, and the trailing
                    ' space is part of the result.
                    If d.Ticks <> 0 Then
                        fieldValue = "{ ts '" & Format(CDate(Value), "yyyy-MM-dd HH:mm:ss") & "' } "
                    Else
                        fieldValue = "NULL"
                    End If
                Else
                    fieldValue = "NULL"
                End If
            Case Global.OblaTec.BW2Global.DataTypeEnum.tString, Global.OblaTec.BW2Global.DataTypeEnum.tUniqueID
                If Value Is Nothing Then
                    fieldValue = ""
                Else
                    ' Single quotes are doubled, so it's becomes it''s. A Nothing value gives an
                    ' empty string rather than NULL.
                    fieldValue = Replace(Value.ToString, "'", "''")
                End If
            Case Global.OblaTec.BW2Global.DataTypeEnum.tByteArray
                If Value Is Nothing Then
                    fieldValue = "NULL"
                Else
                    Dim b As Byte() = CType(Value, Byte())
                    ' Arrays under 8000 bytes become a hex literal. Larger arrays produce the
                    ' placeholder text "System.Byte[]" instead of their content.
                    If b.Length < 8000 Then
                        Dim sb As New StringBuilder(b.Length * 2 + 2)
                        sb.Append("0x")
                        For i = 0 To b.Length - 1
                            ' Hex omits leading zeros, so bytes below 16 are padded to two digits.
                            ' Example: bytes 10 and 255 give "0x0AFF".
                            If b(i) < 16 Then sb.Append("0")
                            sb.Append(Hex(b(i)))
                        Next
                        fieldValue = sb.ToString()
                    Else
                        fieldValue = "System.Byte[]"
                    End If
                End If
            Case Else
                ' Any other type goes through CStr. If the conversion fails, the result is NULL
                ' instead of an exception.
                If Value Is Nothing OrElse Value Is DBNull.Value Then
                    fieldValue = "NULL"
                Else
                    Try
                        fieldValue = CStr(Value)
                    Catch
                        fieldValue = "NULL"
                    End Try
                End If
        End Select
        Return fieldValue
    End Function

    ''' <summary>
    ''' Reads a buffer laid out as a skipped Int32, a row count, a field count, every field's name
    ''' and type byte, then all rows of the first field, all rows of the second, and so on. It
    ''' returns a table of field name to first-row value. With no rows or no fields the table is
    ''' empty.
    ''' </summary>
    Friend Shared Function GetStreamProperties(ByVal b() As Byte) As Hashtable
        Dim h As New Hashtable
        Dim ms As New MemoryStream(b, False)
        Dim bkr As BinaryReader
        bkr = New BinaryReader(ms)
        ' The leading Int32 is read only to move past it; its value is not used here.
        bkr.ReadInt32()
        Dim rows As Integer = bkr.ReadInt32
        Dim i As Integer
        If rows > 0 Then
            Dim FieldCount = bkr.ReadInt32()
            If FieldCount > 0 Then
                Dim FieldName(FieldCount - 1) As String
                Dim FieldType(FieldCount - 1) As OblaTec.BW2Global.DataTypeEnum
                For i = 0 To FieldCount - 1
                    FieldName(i) = bkr.ReadString()
                    FieldType(i) = CType(bkr.ReadByte(), OblaTec.BW2Global.DataTypeEnum)
                Next
                ' Values are stored column by column, so every later row of a field must be read
                ' and discarded to reach the next field. Each skip must consume exactly the width
                ' WriteTypeSpecific wrote, or all later columns would be misread.
                For fieldIndex = 0 To FieldCount - 1
                    Dim v As Object = Nothing
                    Dim r As Integer
                    Select Case FieldType(fieldIndex)
                        Case Global.OblaTec.BW2Global.DataTypeEnum.tLong
                            v = bkr.ReadInt64()
                            For r = 1 To rows - 1
                                bkr.ReadInt64()
                            Next
                        Case Global.OblaTec.BW2Global.DataTypeEnum.tInteger
                            v = bkr.ReadInt32()
                            For r = 1 To rows - 1
                                bkr.ReadInt32()
                            Next
                        Case Global.OblaTec.BW2Global.DataTypeEnum.tShort
                            v = bkr.ReadInt16()
                            For r = 1 To rows - 1
                                bkr.ReadInt16()
                            Next
                        Case Global.OblaTec.BW2Global.DataTypeEnum.tByte
                            v = bkr.ReadByte()
                            For r = 1 To rows - 1
                                bkr.ReadByte()
                            Next
                        Case Global.OblaTec.BW2Global.DataTypeEnum.tBoolean
                            v = bkr.ReadBoolean()
                            For r = 1 To rows - 1
                                bkr.ReadBoolean()
                            Next
                        Case Global.OblaTec.BW2Global.DataTypeEnum.tDecimal
                            ' Reassembles the 16 bytes that BinaryWriter writes for a Decimal as
                            ' the four 32-bit parts the Decimal constructor takes, in the same
                            ' order.
                            v = New Decimal(New Integer() {bkr.ReadInt32, bkr.ReadInt32, bkr.ReadInt32, bkr.ReadInt32})
                            For r = 1 To rows - 1
                                bkr.ReadInt32()
                                bkr.ReadInt32()
                                bkr.ReadInt32()
                                bkr.ReadInt32()
                            Next
                        Case Global.OblaTec.BW2Global.DataTypeEnum.tDouble
                            v = bkr.ReadDouble()
                            For r = 1 To rows - 1
                                bkr.ReadDouble()
                            Next
                        Case Global.OblaTec.BW2Global.DataTypeEnum.tDate
                            Dim l As Long = bkr.ReadInt64()
                            ' The -1 sentinel written for a missing date leaves v as Nothing, so
                            ' that field gets no entry.
                            If l >= 0 Then v = New DateTime(l)
                            For r = 1 To rows - 1
                                bkr.ReadInt64()
                            Next
                        Case Global.OblaTec.BW2Global.DataTypeEnum.tString, Global.OblaTec.BW2Global.DataTypeEnum.tUniqueID
                            v = bkr.ReadString()
                            For r = 1 To rows - 1
                                bkr.ReadString()
                            Next
                        Case Global.OblaTec.BW2Global.DataTypeEnum.tByteArray
                            Dim length As Integer = bkr.ReadInt32
                            ' A length of 0 marks a null or empty array. v stays Nothing, but the
                            ' remaining rows are still skipped by their own lengths.
                            If length > 0 Then
                                v = bkr.ReadBytes(length)
                            End If
                            For r = 1 To rows - 1
                                length = bkr.ReadInt32
                                If length > 0 Then
                                    bkr.ReadBytes(length)
                                End If
                            Next
                    End Select
                    ' Only fields whose first value is present are added. Strings are always
                    ' present, so an empty string is kept.
                    If Not v Is Nothing Then h(FieldName(fieldIndex)) = v
                Next
            End If

        End If
        ' The reader and stream are closed here. They wrap the caller's array, which is not
        ' changed because the stream was opened read-only.
        bkr.Close()
        ms.Close()
        Return h
    End Function

    ''' <summary>
    ''' Renders a value as SQL-style text much like ToSQLString. Booleans come out explicitly as "1"
    ''' or "0", and strings and unique ids are returned unchanged with no quote doubling.
    ''' </summary>
    Public Shared Function GetString(ByVal Value As Object, ByVal DataType As OblaTec.BW2Global.DataTypeEnum) As String
        Dim fieldValue As String
        If TypeOf (Value) Is DBNull Then
            Return "NULL"
        End If
        Select Case DataType
            Case Global.OblaTec.BW2Global.DataTypeEnum.tBoolean
                ' CType to Boolean throws for text that is not a Boolean, such as "abc", because
                ' there is no Try here.
                If CType(Value, Boolean) Then
                    fieldValue = "1"
                Else
                    fieldValue = "0"
                End If
            Case Global.OblaTec.BW2Global.DataTypeEnum.tDate
                If IsDate(Value) Then
                    Dim d = CDate(Value)
                    ' As in ToSQLString, a zero-tick date means NULL, and other dates use the ODBC
                    ' timestamp escape with whole seconds.
                    If d.Ticks <> 0 Then
                        fieldValue = "{ ts '" & Format(CDate(Value), "yyyy-MM-dd HH:mm:ss") & "' } "

                    Else
                        fieldValue = "NULL"
                    End If
                Else
                    fieldValue = "NULL"
                End If
            Case Global.OblaTec.BW2Global.DataTypeEnum.tString, Global.OblaTec.BW2Global.DataTypeEnum.tUniqueID
                fieldValue = Value.ToString
            Case Global.OblaTec.BW2Global.DataTypeEnum.tByteArray
                If Value Is Nothing Then
                    fieldValue = "NULL"
                Else
                    Dim b As Byte() = CType(Value, Byte())
                    ' Uses the same 8000-byte limit and two-digit hex padding as ToSQLString.
                    If b.Length < 8000 Then
                        Dim sb As New StringBuilder(b.Length * 2 + 2)
                        sb.Append("0x")
                        For i = 0 To b.Length - 1
                            If b(i) < 16 Then sb.Append("0")
                            sb.Append(Hex(b(i)))
                        Next
                        fieldValue = sb.ToString()
                    Else
                        fieldValue = "System.Byte[]"
                    End If
                End If
            Case Else
                If Value Is Nothing OrElse Value Is DBNull.Value Then
                    fieldValue = "NULL"
                Else
                    Try
                        fieldValue = CStr(Value)
                    Catch
                        fieldValue = "NULL"
                    End Try
                End If
        End Select
        Return fieldValue
    End Function

    ''' <summary>
    ''' Lowercases the backend name so matching ignores case, and also accepts generic names such as
    ''' "integer", "double", "longvarchar" and "longvarbinary". The field name and CLR type t settle
    ''' cases where the backend name alone is ambiguous. t must be set whenever the name is
    ''' "timestamp" or "unknown type".
    ''' </summary>
    Friend Shared Function DatabaseTypeToDataType(ByVal fieldname As String, ByVal t As Type, ByVal BackendName As String) As OblaTec.BW2Global.DataTypeEnum
        Select Case LCase(BackendName)
            Case "bigint"
                Return Global.OblaTec.BW2Global.DataTypeEnum.tLong
            Case "int", "integer"
                Return Global.OblaTec.BW2Global.DataTypeEnum.tInteger
            Case "smallint"
                Return Global.OblaTec.BW2Global.DataTypeEnum.tShort
            Case "tinyint", "byte"
                Return Global.OblaTec.BW2Global.DataTypeEnum.tByte
            Case "bit"
                Return Global.OblaTec.BW2Global.DataTypeEnum.tBoolean
            Case "decimal", "numeric", "money", "smallmoney"
                Return Global.OblaTec.BW2Global.DataTypeEnum.tDecimal
            Case "float", "real", "double"
                Return Global.OblaTec.BW2Global.DataTypeEnum.tDouble
            Case "date", "datetime", "smalldatetime"
                Return Global.OblaTec.BW2Global.DataTypeEnum.tDate
            Case "char", "nchar", "nvarchar", "text", "ntext", "longvarchar"
                Return Global.OblaTec.BW2Global.DataTypeEnum.tString
            Case "varchar"
                ' A varchar column whose name ends in "guid", ignoring case, is treated as a
                ' unique id. "CustomerGuid" gives tUniqueID, while "Name" gives tString.
                If LCase(fieldname).EndsWith("guid") Then
                    Return Global.OblaTec.BW2Global.DataTypeEnum.tUniqueID
                Else
                    Return Global.OblaTec.BW2Global.DataTypeEnum.tString
                End If
            Case "binary", "varbinary", "image", "longvarbinary"
                Return Global.OblaTec.BW2Global.DataTypeEnum.tByteArray
            Case "uniqueidentifier"
                Return Global.OblaTec.BW2Global.DataTypeEnum.tUniqueID
            Case "timestamp"
                ' "timestamp" can be either a date or a row version, so the CLR type decides:
                ' DateTime gives tDate, and anything else gives a byte array.
                If t.Name = "DateTime" Then
                    Return Global.OblaTec.BW2Global.DataTypeEnum.tDate
                Else
                    Return Global.OblaTec.BW2Global.DataTypeEnum.tByteArray
                End If
            Case "unknown type"
                ' For a backend that reports no type name, the CLR type decides. Both byte-array
                ' checks give tByteArray, and every other type falls back to tString.
                If t.Name = "Boolean" Then
                    Return Global.OblaTec.BW2Global.DataTypeEnum.tBoolean
                ElseIf t Is GetType(Byte()) Then
                    Return Global.OblaTec.BW2Global.DataTypeEnum.tByteArray
                ElseIf t.Name = "Byte[]" Then
                    Return Global.OblaTec.BW2Global.DataTypeEnum.tByteArray
                Else
                    Return Global.OblaTec.BW2Global.DataTypeEnum.tString
                End If
            Case Else
                Return Global.OblaTec.BW2Global.DataTypeEnum.tString
        End Select
    End Function
End Class
