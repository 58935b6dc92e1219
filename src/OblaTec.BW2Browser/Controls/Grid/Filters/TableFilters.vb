' Keeps a list of grid filter conditions and moves it between a line-per-statement text form, a
' binary stream and the table's own filter list. Parse clears the list and rebuilds it through
' ParseSingleStatement and Add, and GetString writes text that Parse reads back. WriteToStream and
' ReadFromStream share one record layout. SetInTable passes the items to the table, resolving
' bracketed link values first.
Imports OblaTec.BW2Browser.Tools
Namespace Controls.Grid.Filters


Friend Class TableFilters


  ''' <summary>
  ''' One parsed condition. Complement is set when the statement used NOT, and Value holds the text
  ''' without its surrounding quotes.
  ''' </summary>
  Friend Structure TableFilterItem
    Dim Field As String
    Dim [Operator] As FilterOperator
    Dim Value As String
    Dim Complement As Boolean
  End Structure

  ''' <summary>
  ''' An empty list is an array with upper bound -1, never Nothing, so Add grows it by one and Count
  ''' gives 0.
  ''' </summary>
  Private m_Items() As TableFilterItem

  Public Sub New()
    ReDim m_Items(-1)
  End Sub

  Public Sub Clear()
    ReDim m_Items(-1)
  End Sub

  Public Sub Parse(s As String, tb As Table)
    Clear()

    If s Is Nothing OrElse s.Trim = "" Then Exit Sub

    Dim lines() As String = Split(s, vbLf)
    For i As Integer = 0 To lines.GetUpperBound(0)
      ParseSingleStatement(lines(i), i + 1, tb)
    Next
  End Sub

  Private Sub ParseSingleStatement(s As String, Line As Integer, tb As Table)
    s = s.Trim
    ' Rewriting <= and >= as =< and => lets the search for = below find the start of the operator;
    ' otherwise "a <= 5" would give the field "a <".
    s = s.Replace("<=", "=<")
    s = s.Replace(">=", "=>")

    'find field
    Dim FieldName As String
    Dim FilterOp As FilterOperator
    Dim FilterValue As String
    Dim NOT_ As Boolean

    ' For "Name not = x" pos is 5 and s(8) is the space after not, so NOT counts; in "Name notes =
    ' x" s(8) is a letter and the match is dropped.
    Dim pos As Integer = InStr(s.ToLower(Globalization.CultureInfo.InvariantCulture), " not")
    If pos > 0 AndAlso s.Length > pos + 3 AndAlso Char.IsLetterOrDigit(s(pos + 3)) Then pos = 0
    If pos > 0 Then NOT_ = True

    ' An = anywhere wins over > or <. The bare-space fallback splits "Name LIKEabc" at its first
    ' space.
    If pos <= 0 Then pos = InStr(s, "=")
    If pos <= 0 Then pos = InStr(s, ">")
    If pos <= 0 Then pos = InStr(s, "<")
    If pos <= 0 Then pos = InStr(s.ToLower(Globalization.CultureInfo.InvariantCulture), " like ")
    If pos <= 0 Then pos = InStr(s, " ")
    If pos <= 0 Then Throw New Exception("unknown operator in Line " & Line)
    pos -= 1

    FieldName = s.Substring(0, pos).Trim
    ' Skips " not" so that s starts at the operator; each branch below then sets pos to the length
    ' of its token.
    If NOT_ Then pos += 4 'add the length of _NOT

    s = s.Substring(pos).Trim

    'find operator
    If s.StartsWith("=<") Then
      FilterOp = FilterOperator.smallerequal : pos = 2
    ElseIf s.StartsWith("=>") Then
      FilterOp = FilterOperator.biggerequal : pos = 2
    ElseIf s.StartsWith("=") Then
      FilterOp = FilterOperator.equal : pos = 1
    ElseIf s.StartsWith("<") Then
      FilterOp = FilterOperator.smaller : pos = 1
    ElseIf s.StartsWith(">") Then
      FilterOp = FilterOperator.bigger : pos = 1
    ElseIf s.StartsWith("like", StringComparison.InvariantCultureIgnoreCase) Then
      FilterOp = FilterOperator.likebegin : pos = 4
    Else
      Throw New Exception("unknown operator in Line " & Line)
    End If

    s = s.Substring(pos).Trim
    If s = "" Then Throw New Exception("unknown value in Line " & Line)

    ' 'abc' becomes abc, and '' becomes an empty value, which passes the check above because that
    ' check runs before stripping.
    If s.StartsWith("'") Then s = s.Substring(1)
    If s.EndsWith("'") Then s = s.Substring(0, s.Length - 1)

    FilterValue = s

    If FieldName.Trim = "" Then Throw New Exception("unknown field in Line " & Line)

    ' A case-insensitive match adopts the column's own spelling; unmatched names such as "all
    ' columns" stay as typed.
    If tb IsNot Nothing Then
      For i As Integer = 0 To tb.Columns.Count - 1
        If String.Equals(tb.Columns.Column(i).Name, FieldName, StringComparison.InvariantCultureIgnoreCase) Then
          FieldName = tb.Columns.Column(i).Name
          Exit For
        End If
      Next
    End If


    Dim Item As New TableFilterItem
    Item.Field = FieldName
    Item.Operator = FilterOp
    Item.Value = FilterValue
    Item.Complement = NOT_

    Add(Item)
  End Sub


  Friend Sub Add(t As TableFilterItem)
    ReDim Preserve m_Items(m_Items.GetUpperBound(0) + 1)
    m_Items(m_Items.GetUpperBound(0)) = t
  End Sub

  ''' <summary>
  ''' Prints field, optional NOT, operator and value per line, using the =&lt; and =&gt; forms Parse
  ''' accepts; both LIKE kinds print as LIKE, which Parse reads as likebegin.
  ''' </summary>
  Public Function GetString() As String
    If m_Items.GetUpperBound(0) < 0 Then Return ""

    Dim s(m_Items.GetUpperBound(0)) As String
    Dim op As String

    For i As Integer = 0 To m_Items.GetUpperBound(0)
      With m_Items(i)

        s(i) = .Field & " "

        If .Complement Then
          s(i) = s(i) & "NOT "
        End If

        Select Case .Operator
          Case FilterOperator.bigger : op = ">"
          Case FilterOperator.biggerequal : op = "=>"
          Case FilterOperator.equal : op = "="
          Case FilterOperator.likebegin : op = "LIKE"
          Case FilterOperator.likemid : op = "LIKE"
          Case FilterOperator.smaller : op = "<"
          Case FilterOperator.smallerequal : op = "=<"
        End Select

        s(i) = s(i) & op & " "

        ' An empty value prints as '' so the line still carries a value for Parse.
        If .Value = "" Then s(i) = s(i) & "''" Else s(i) = s(i) & .Value

      End With
    Next

    Return Join(s, vbLf)
  End Function


  Default Friend ReadOnly Property Item(Index As Integer) As TableFilterItem
    Get
      Return m_Items(Index)
    End Get
  End Property

  Public ReadOnly Property Count As Integer
    Get
      Return m_Items.Length
    End Get
  End Property

  ''' <summary>
  ''' Layout: an Int32 0, the item count, then per item Field, operator byte, Value and complement
  ''' byte; ReadFromStream skips the first Int32.
  ''' </summary>
  Public Sub WriteToStream(bw As IO.BinaryWriter)
    bw.Write(0)
    bw.Write(m_Items.Length)

    For i As Integer = 0 To m_Items.GetUpperBound(0)
      With m_Items(i)
        bw.Write(.Field)
        bw.Write(CByte(.Operator))
        bw.Write(.Value)
        bw.Write(CByte(.Complement))
      End With
    Next
  End Sub

  Public Sub ReadFromStream(br As IO.BinaryReader)
    Clear()
    Try
      br.ReadInt32()
      Dim c As Integer = br.ReadInt32()
      ReDim m_Items(c - 1)

      For i As Integer = 0 To c - 1
        With m_Items(i)
          .Field = br.ReadString()
          .Operator = CType(br.ReadByte(), FilterOperator)
          .Value = br.ReadString()
          .Complement = br.ReadByte() <> 0
        End With
      Next
    Catch ex As Exception
      Clear()
      Throw New Exception("unable to read filters !")
    End Try
  End Sub

  Public Sub SetInTable(tb As Table, TG As TreeGrid)
    For i As Integer = 0 To m_Items.GetUpperBound(0)
      With m_Items(i)
        Dim vl As Object
        If .Value Is Nothing Then
          vl = ""
        ' TG is dereferenced only for values shaped like [{...}], which are resolved through the
        ' container's business item when one exists.
        ElseIf .Value.StartsWith("[{") AndAlso .Value.EndsWith("}]") AndAlso TG.Container.BusinessItem IsNot Nothing Then
          'this is a link
          vl = TG.Container.BusinessItem.GetHierarchicalValue(.Value)
        Else
          vl = .Value
        End If

        ' Items whose field is neither accepted here nor "all columns" are skipped; "all columns"
        ' is passed as column index -1.
        If tb.Columns(.Field) Then
          tb.Filters.Add(tb.Columns.Column(.Field).Index, .Operator, vl, .Complement, False)
        ElseIf String.Equals(.Field, "all columns", StringComparison.InvariantCultureIgnoreCase) Then
          tb.Filters.Add(-1, .Operator, vl, .Complement, False)
        End If
      End With
    Next
  End Sub

End Class

End Namespace
