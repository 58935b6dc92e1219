''' <summary>
''' DBScript: the scripts the client sends, run against the portal's database.
''' </summary>
<Collection("database")>
Public Class DBScriptTests
    Implements IDisposable

    ''' <summary>
    ''' Each test builds its own application; the Collection attribute groups this class with the
    ''' other database classes, so xUnit never runs them in parallel.
    ''' </summary>
    Private ReadOnly m_app As Application = TestDatabase.NewApplication()
    Private ReadOnly m_sess As Session
    Private ReadOnly m_handler As New IOHandler()

    Public Sub New()
        ' The handler is initialised against the application before the session is made, and
        ' DBScript needs both.
        m_handler.Init(m_app, New ApplicationLogWriter())
        m_sess = TestDatabase.NewSession(m_app)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The handler is disposed before the application it was initialised with.
        m_handler.Dispose()
        m_app.Dispose()
    End Sub

    ''' <summary>
    ''' Runs the statements, each given as command, arg1, arg2, and returns what the script wrote.
    ''' </summary>
    Private Function Run(ParamArray statements()() As String) As BinaryReader
        Dim ms As New MemoryStream()
        Dim bw As New BinaryWriter(ms)
        ' Request layout: a statement count, then for each statement the kind tag "STR" and its
        ' three strings.
        bw.Write(statements.Length)
        For Each s() As String In statements
            bw.Write("STR")
            bw.Write(s(0))
            bw.Write(s(1))
            bw.Write(s(2))
        Next
        Dim output As New MemoryStream()
        ' The Using block disposes the script even when HandleRequest throws, as in the
        ' failing-statement test.
        Using script As New DBScript(m_handler, m_sess)
            script.HandleRequest(New BinaryReader(New MemoryStream(ms.ToArray())), New BinaryWriter(output))
        End Using
        Return New BinaryReader(New MemoryStream(output.ToArray()))
    End Function

    ''' <summary>
    ''' Reads one result table: its marker, rows, fields, values and name. Returns the name and
    ''' the first field's values as text.
    ''' </summary>
    Private Shared Function ReadTable(ByVal br As BinaryReader, ByRef name As String) As List(Of String)
        ' Table layout: marker byte 1, row count, field count, a name and type byte per field, the
        ' values column by column (every row of field 0 before field 1), a closing 0 byte and the
        ' table name.
        Assert.Equal(CByte(1), br.ReadByte())
        Dim rows As Integer = br.ReadInt32()
        Dim fields As Integer = br.ReadInt32()
        Dim types As New List(Of DataTypeEnum)
        For i As Integer = 1 To fields
            br.ReadString()
            types.Add(CType(br.ReadByte(), DataTypeEnum))
        Next
        Dim first As New List(Of String)
        For f As Integer = 0 To fields - 1
            For r As Integer = 1 To rows
                Dim v As String
                Select Case types(f)
                    ' Dates travel as an Int64, like tLong.
                    Case DataTypeEnum.tLong, DataTypeEnum.tDate : v = CStr(br.ReadInt64())
                    Case DataTypeEnum.tInteger : v = CStr(br.ReadInt32())
                    Case DataTypeEnum.tShort : v = CStr(br.ReadInt16())
                    Case DataTypeEnum.tByte : v = CStr(br.ReadByte())
                    Case DataTypeEnum.tBoolean : v = CStr(br.ReadBoolean())
                    Case DataTypeEnum.tDouble : v = CStr(br.ReadDouble())
                    Case DataTypeEnum.tDecimal : v = CStr(br.ReadDecimal())
                    ' Byte arrays carry an Int32 length prefix; only the length is kept as text.
                    Case DataTypeEnum.tByteArray : v = CStr(br.ReadBytes(br.ReadInt32()).Length)
                    Case Else : v = br.ReadString()
                End Select
                If f = 0 Then first.Add(v)
            Next
        Next
        Assert.Equal(CByte(0), br.ReadByte())
        name = br.ReadString()
        Return first
    End Function

    <Fact>
    Public Sub Select_WritesTheRowsAsANamedTable()
        ' Filtering on the session's own user ID yields one row, whose first field, User_Code,
        ' must equal the session's user name.
        Dim out As BinaryReader = Run({"SELECT", "me", "SELECT User_Code, User_ID FROM tbw2Users WHERE User_ID = " & m_sess.m_UserID})
        Dim name As String = Nothing
        Dim values As List(Of String) = ReadTable(out, name)
        Assert.Equal("me", name)
        Assert.Equal({m_sess.m_UserName}, values.ToArray())
        ' A position equal to the length proves nothing follows the single table.
        Assert.Equal(out.BaseStream.Length, out.BaseStream.Position)
    End Sub

    <Fact>
    Public Sub If_ComparesNumbersAsNumbersAndRunsTheElseBranch()
        ' "2>=10" is false as numbers but true as text, where "2" sorts after "1"; getting only
        ' the else table and the one after ENDIF shows a numeric comparison.
        Dim out As BinaryReader = Run(
            {"IF", CStr(CInt(DBCondition.CompareValue)), "2>=10"},
            {"SELECT", "then", "SELECT 1 AS x"},
            {"ELSE", "", ""},
            {"SELECT", "else", "SELECT 2 AS x"},
            {"ENDIF", "", ""},
            {"SELECT", "after", "SELECT 3 AS x"})
        Dim name As String = Nothing
        ' The first table is the else branch's, with x = 2.
        Assert.Equal({"2"}, ReadTable(out, name).ToArray())
        Assert.Equal("else", name)
        ReadTable(out, name)
        Assert.Equal("after", name)
        Assert.Equal(out.BaseStream.Length, out.BaseStream.Position)
    End Sub

    <Fact>
    Public Sub If_NonEmptyOverASelectWithoutRowsSkipsTheBranch()
        ' NonEmpty over a query that returns no rows is false, so the branch writes nothing at
        ' all, not even an empty table.
        Dim out As BinaryReader = Run(
            {"IF", CStr(CInt(DBCondition.NonEmpty)), "select User_ID FROM tbw2Users WHERE User_ID = -1"},
            {"SELECT", "then", "SELECT 1 AS x"},
            {"ENDIF", "", ""})
        Assert.Equal(0L, out.BaseStream.Length)
    End Sub

    <Fact>
    Public Sub AFailingStatement_RaisesAnErrorWithTheScriptsMark()
        ' The "M" statement sets a mark that is carried on the exception from the next failing
        ' statement, and the message names the missing table.
        Dim ex As PelriVexException = Assert.Throws(Of PelriVexException)(
            Function() Run({"M", "step-7", ""}, {"SELECT", "bad", "SELECT * FROM tbw2NoSuchTable"}))
        Assert.Equal("step-7", ex.Mark)
        Assert.Contains("tbw2NoSuchTable", ex.Message, StringComparison.OrdinalIgnoreCase)
    End Sub

    <Fact>
    Public Sub Proc_InAFalseBranchIsSkippedAndTheScriptGoesOn()
        ' Written by hand because a PROC statement has its own layout: the tag "PROC", two
        ' strings, a parameter count, then a name, type byte and value for each parameter.
        Dim ms As New MemoryStream()
        Dim bw As New BinaryWriter(ms)
        bw.Write(5)
        bw.Write("STR") : bw.Write("IF") : bw.Write(CStr(CInt(DBCondition.CompareValue))) : bw.Write("2>=10")
        bw.Write("STR") : bw.Write("SELECT") : bw.Write("DBScript") : bw.Write("SELECT 1 AS DBScript_ID")
        bw.Write("PROC") : bw.Write("Forward") : bw.Write("BW2_Images_DBScript_Data") : bw.Write(1)
        ' The parameter value refers to the result of the SELECT above it; since the branch is
        ' false neither statement runs, and the script still goes on to the final SELECT.
        bw.Write("ID") : bw.Write(CByte(DataTypeEnum.tString)) : bw.Write("[{ResultSet.DBScript.DBScript_ID}]")
        bw.Write("STR") : bw.Write("ENDIF") : bw.Write("") : bw.Write("")
        bw.Write("STR") : bw.Write("SELECT") : bw.Write("after") : bw.Write("SELECT 3 AS x")
        Dim output As New MemoryStream()
        Using script As New DBScript(m_handler, m_sess)
            script.HandleRequest(New BinaryReader(New MemoryStream(ms.ToArray())), New BinaryWriter(output))
        End Using
        Dim name As String = Nothing
        ' The output holds only the "after" table, with x = 3.
        Assert.Equal({"3"}, ReadTable(New BinaryReader(New MemoryStream(output.ToArray())), name).ToArray())
        Assert.Equal("after", name)
    End Sub
End Class
