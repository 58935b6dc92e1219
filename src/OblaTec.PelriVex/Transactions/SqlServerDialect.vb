Imports System.Text.RegularExpressions

Namespace Transactions
    ''' <summary>
    ''' The server's statements are written in SQL Server's dialect. For DatabaseType "MySQL"
    ''' (MariaDB through ODBC) OdbcTrxStorageGroup passes each statement through ToMariaDB, which
    ''' rewrites the T-SQL forms those statements use: DATEADD(part, n, date), DATEDIFF(part, a, b),
    ''' CONVERT(type, date, 102), SELECT/DELETE TOP n and table hints such as WITH (ROWLOCK), which
    ''' MariaDB has no syntax for (InnoDB locks the rows it writes). A number given as a date counts days from
    ''' 1900-01-01, as in SQL Server. Text in quotes and all other SQL pass unchanged; GetDate() is
    ''' a function of the database (pelrivex-schema.sql).
    ''' </summary>
    Friend Module SqlServerDialect
        Private ReadOnly s_Call As New Regex("\b(DATEADD|DATEDIFF|CONVERT)\s*\(", RegexOptions.IgnoreCase)
        Private Const HintName As String = "(?:NOLOCK|ROWLOCK|UPDLOCK|HOLDLOCK|SERIALIZABLE|READPAST|TABLOCKX?|XLOCK|PAGLOCK)"
        Private ReadOnly s_Hint As New Regex("\s+WITH\s*\(\s*" & HintName & "(?:\s*,\s*" & HintName & ")*\s*\)", RegexOptions.IgnoreCase)
        Private ReadOnly s_Top As New Regex("\b(SELECT|DELETE)\s+TOP\s*(?:\(\s*(\d+)\s*\)|(\d+))", RegexOptions.IgnoreCase)

        Friend Function ToMariaDB(ByVal sql As String) As String
            sql = RewriteCalls(sql)
            Dim h As Match = s_Hint.Match(sql)
            Do While h.Success
                If InQuotes(sql, h.Index) Then
                    h = s_Hint.Match(sql, h.Index + h.Length)
                Else
                    sql = sql.Substring(0, h.Index) & " " & sql.Substring(h.Index + h.Length)
                    h = s_Hint.Match(sql, h.Index)
                End If
            Loop
            ' TOP n becomes LIMIT n at the end of its statement or of the parentheses around it.
            Dim m As Match = s_Top.Match(sql)
            Do While m.Success
                If InQuotes(sql, m.Index) Then
                    m = s_Top.Match(sql, m.Index + m.Length)
                Else
                    Dim endAt As Integer = Scan(sql, m.Index + m.Length, False)
                    sql = sql.Substring(0, endAt) & " LIMIT " & m.Groups(2).Value & m.Groups(3).Value & sql.Substring(endAt)
                    sql = sql.Substring(0, m.Index) & m.Groups(1).Value & sql.Substring(m.Index + m.Length)
                    m = s_Top.Match(sql, m.Index)
                End If
            Loop
            Return sql
        End Function

        Private Function RewriteCalls(ByVal sql As String) As String
            Dim m As Match = s_Call.Match(sql)
            Do While m.Success
                Dim nextAt As Integer = m.Index + m.Length
                If Not InQuotes(sql, m.Index) Then
                    Dim args As New List(Of String)
                    Dim i As Integer = m.Index + m.Length
                    Dim e As Integer
                    Do
                        e = Scan(sql, i, True)
                        If e >= sql.Length Then Return sql ' unbalanced: the database reports it
                        args.Add(RewriteCalls(sql.Substring(i, e - i)).Trim())
                        i = e + 1
                    Loop Until sql(e) = ")"c
                    Dim t As String = Rewrite(m.Groups(1).Value.ToUpperInvariant(), args)
                    If t IsNot Nothing Then
                        sql = sql.Substring(0, m.Index) & t & sql.Substring(i)
                        nextAt = m.Index + t.Length
                    End If
                End If
                m = s_Call.Match(sql, nextAt)
            Loop
            Return sql
        End Function

        ''' <summary>
        ''' The MariaDB form of a call with its arguments already rewritten; Nothing leaves the call
        ''' as it is (MariaDB's own two-argument DATEDIFF and CONVERT).
        ''' </summary>
        Private Function Rewrite(ByVal name As String, ByVal args As List(Of String)) As String
            If args.Count <> 3 Then Return Nothing
            Select Case name
                Case "DATEADD"
                    Return "DATE_ADD(" & AsDate(args(2)) & ", INTERVAL (" & args(1) & ") " & Unit(args(0)) & ")"
                Case "DATEDIFF"
                    ' SQL Server counts the boundaries crossed: for days that is MariaDB's DATEDIFF
                    ' (later date first), for other parts TIMESTAMPDIFF counts whole units.
                    If Unit(args(0)) = "DAY" Then Return "DATEDIFF(" & AsDate(args(2)) & ", " & AsDate(args(1)) & ")"
                    Return "TIMESTAMPDIFF(" & Unit(args(0)) & ", " & AsDate(args(1)) & ", " & AsDate(args(2)) & ")"
                Case Else
                    ' CONVERT(type, date, 102) is the date as yyyy.mm.dd
                    If args(2) <> "102" Then Return Nothing
                    Return "DATE_FORMAT(" & args(1) & ", '%Y.%m.%d')"
            End Select
        End Function

        ' SQL Server's short date parts; full names (minute, day...) are MariaDB's as well
        Private Function Unit(ByVal part As String) As String
            Select Case part.ToLowerInvariant()
                Case "mi", "n" : Return "MINUTE"
                Case "dd", "d" : Return "DAY"
                Case Else : Return part.ToUpperInvariant()
            End Select
        End Function

        Private Function AsDate(ByVal arg As String) As String
            Dim days As Integer
            If Not Integer.TryParse(arg, days) Then Return arg
            Return "TIMESTAMP'" & New Date(1900, 1, 1).AddDays(days).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "'"
        End Function

        Private Function InQuotes(ByVal sql As String, ByVal index As Integer) As Boolean
            Dim n As Integer = 0
            For i As Integer = 0 To index - 1
                If sql(i) = "'"c Then n += 1
            Next
            Return n Mod 2 = 1
        End Function

        ''' <summary>
        ''' The index of the first ")" (with atComma also ",") outside quotes and at the depth of
        ''' pos; the length of sql where there is none.
        ''' </summary>
        Private Function Scan(ByVal sql As String, ByVal pos As Integer, ByVal atComma As Boolean) As Integer
            Dim depth As Integer = 0
            Dim quoted As Boolean = False
            For i As Integer = pos To sql.Length - 1
                Select Case sql(i)
                    Case "'"c : quoted = Not quoted
                    Case "("c : If Not quoted Then depth += 1
                    Case ")"c
                        If Not quoted Then
                            If depth = 0 Then Return i
                            depth -= 1
                        End If
                    Case ","c : If Not quoted AndAlso atComma AndAlso depth = 0 Then Return i
                End Select
            Next
            Return sql.Length
        End Function
    End Module
End Namespace
