Imports OblaTec.BW2Browser.Tools

Namespace BusinessObjects

    ''' <summary>
    ''' Keeps a cube definition in two forms. Runtime_XML is a template in which the SQL and table
    ''' settings appear as placeholders, and the setting values live in separate Runtime_
    ''' properties. Cube_DefinitionXML is the same XML with those values filled back in. It also
    ''' builds the grouped data query and the filter column tables from these settings.
    ''' </summary>
    Public Class Cube
        Inherits OblaTec.BW2Browser.OverridableBusinessItem

        ''' <summary>
        ''' Re-entry guard for OnPropertyChanged: while it is True, nested change notifications
        ''' return at once, so property writes made inside the handler cannot start another round of
        ''' extraction and rebuilding.
        ''' </summary>
        Private m_PropertyChanging As Boolean = False

        ''' <summary>
        ''' Adds the runtime properties, then seeds Runtime_XML from the stored definition, or from
        ''' the default template when no definition is stored yet.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            ' Each Runtime_ property holds the value of one placeholder element of the cube XML;
            ' the seven names must match those handled in OnPropertyChanged.
            Properties.Add("Runtime_SQLStatement", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("Runtime_SQLWhere", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("Runtime_TableNames", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("Runtime_BaseTableName", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("Runtime_XML", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("Runtime_DropBaseTableStatement", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("Runtime_CreateBaseTableStatement", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)

            ' An empty stored definition gets the default template from InitXML, in which every
            ' setting is still a placeholder.
            Dim S As String = CType(Properties("Cube_DefinitionXML").Value, String)
            If S = "" Then
                S = InitXML()
            ElseIf Microsoft.VisualBasic.InStr(S, "DropBaseTableStatement", CompareMethod.Text) <= 0 Then
                Dim SS As String
                SS = "<Optimizations>" & vbCr
                SS = SS & vbCr
                SS = SS & vbTab & vbTab & "<BaseTableName>[{BaseTableName}]</BaseTableName>" & vbCr
                SS = SS & vbCr
                SS = SS & vbTab & vbTab & "<DropBaseTableStatement>[{DropBaseTableStatement}]</DropBaseTableStatement>" & vbCr
                SS = SS & vbCr
                SS = SS & vbTab & vbTab & "<CreateBaseTableStatement>[{CreateBaseTableStatement}]</CreateBaseTableStatement>" & vbCr
                SS = SS & vbCr
                SS = SS & vbTab & "</Optimizations>"
                S = Replace(S, "<Optimizations />", SS, , , CompareMethod.Text)
            End If
            ' Assigning Runtime_XML is the change OnPropertyChanged reacts to: it pulls the
            ' setting values out and rebuilds Cube_DefinitionXML.
            Properties("Runtime_XML").Value = S
        End Sub

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()

            ' Flags the editors of the properties that hold SQL text. Any exception is swallowed,
            ' so layout goes on even if a control lookup fails.
            Try
                Properties("Runtime_SQLStatement").FindControl().ContainsSQL = True
                Properties("Runtime_SQLWhere").FindControl().ContainsSQL = True
                Properties("Runtime_DropBaseTableStatement").FindControl().ContainsSQL = True
                Properties("Runtime_CreateBaseTableStatement").FindControl().ContainsSQL = True
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Sync point between the two XML forms. A Runtime_XML edit is split into template and
        ''' values, and any runtime change then rebuilds Cube_DefinitionXML.
        ''' </summary>
        Protected Overrides Sub OnPropertyChanged(Sender As BusinessProperty, OldValue As Object)
            If m_PropertyChanging = False Then
                MyBase.OnPropertyChanged(Sender, OldValue)

                Try
                    ' The flag is set before any OverrideReadOnly call, and the Finally block
                    ' clears it even when invalid XML makes the handler throw.
                    m_PropertyChanging = True
                    'Validate XML
                    If Sender.Name = "Runtime_XML" Then
                        ' Parses the edited XML. Each setting element that holds a literal value
                        ' has that value moved into its Runtime_ property and is reset to its
                        ' placeholder. Elements that already show their placeholder keep the
                        ' current property value.
                        Try
                            Dim FCube As XMLFile
                            FCube = New XMLFile(CType(Properties("Runtime_XML").Value, String))
                            SetRuntimeProperty(FCube, "SQLStatement", "Runtime_SQLStatement")
                            SetRuntimeProperty(FCube, "SQLWhere", "Runtime_SQLWhere")
                            SetRuntimeProperty(FCube, "TableNames", "Runtime_TableNames")
                            SetRuntimeProperty(FCube, "BaseTableName", "Runtime_BaseTableName")
                            SetRuntimeProperty(FCube, "DropBaseTableStatement", "Runtime_DropBaseTableStatement")
                            SetRuntimeProperty(FCube, "CreateBaseTableStatement", "Runtime_CreateBaseTableStatement")
                            ' Writes the placeholder-only text back, so Runtime_XML never shows
                            ' the extracted values twice.
                            Properties("Runtime_XML").OverrideReadOnly(FCube.XMLText)
                        Catch ex As Exception
                            ' Any parse or extraction failure comes out as a BW2Exception whose
                            ' message starts with "Invalid XML:", with the original exception kept
                            ' as the inner one.
                            Throw New BW2Global.BW2Exception("Invalid XML: " & ex.Message, ex)
                        End Try
                    End If

                    ' Runs for a Runtime_XML edit and for a direct edit of any single runtime
                    ' value. Either way the full definition is regenerated from the current
                    ' template and values.
                    Select Case Sender.Name
                        Case "Runtime_XML", "Runtime_SQLStatement", "Runtime_SQLWhere", "Runtime_TableNames", "Runtime_BaseTableName", "Runtime_DropBaseTableStatement", "Runtime_CreateBaseTableStatement"
                            Dim S As String
                            S = CType(Properties("Runtime_XML").Value, String)
                            ' Values are XML-escaped before substitution, because the placeholders
                            ' sit in element content. For example, "A < 5" becomes "A &lt; 5".
                            ' Replacement ignores case, like the placeholder check in
                            ' SetRuntimeProperty.
                            S = Replace(S, "[{SQLStatement}]", EscapeXml(CType(Properties("Runtime_SQLStatement").Value, String)), , , CompareMethod.Text)
                            S = Replace(S, "[{SQLWhere}]", EscapeXml(CType(Properties("Runtime_SQLWhere").Value, String)), , , CompareMethod.Text)
                            S = Replace(S, "[{TableNames}]", EscapeXml(CType(Properties("Runtime_TableNames").Value, String)), , , CompareMethod.Text)
                            S = Replace(S, "[{BaseTableName}]", EscapeXml(CType(Properties("Runtime_BaseTableName").Value, String)), , , CompareMethod.Text)
                            S = Replace(S, "[{DropBaseTableStatement}]", EscapeXml(CType(Properties("Runtime_DropBaseTableStatement").Value, String)), , , CompareMethod.Text)
                            S = Replace(S, "[{CreateBaseTableStatement}]", EscapeXml(CType(Properties("Runtime_CreateBaseTableStatement").Value, String)), , , CompareMethod.Text)
                            ' Cube_DefinitionXML is the stored form that OnCreate reads back on
                            ' the next load.
                            Properties("Cube_DefinitionXML").OverrideReadOnly(S)
                    End Select
                Finally
                    m_PropertyChanging = False
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Escapes the five XML special characters. The ampersand is replaced first, so entities
        ''' added by the later replacements are not escaped again. For example, "a&lt;b &amp; 'c'"
        ''' becomes "a&amp;lt;b &amp;amp; &amp;apos;c&amp;apos;".
        ''' </summary>
        Private Shared Function EscapeXml(s As String) As String
            Return s.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;").Replace("'", "&apos;")
        End Function

        ''' <summary>
        ''' The only control handled is the ButtonAddColumnTag button: its Click event inserts a
        ''' blank column block into Runtime_XML.
        ''' </summary>
        Protected Overrides Sub OnControlEvent(sender As Forms.Control, e As Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)

            Select Case sender.Name
                Case "ButtonAddColumnTag"
                    If e.Name = "Click" Then
                        AddColumnTag()
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Moves one setting out of the parsed XML. RuntimeName is the placeholder text, such as
        ''' "[{SQLWhere}]".
        ''' </summary>
        Private Sub SetRuntimeProperty(ByVal ConfigDOM As XMLFile, ByVal XMLPropName As String, ByVal PropName As String)
            Dim RuntimeName As String = "[{" & XMLPropName & "}]"
            Dim NewRuntimeValue As String = ConfigDOM.GetString(XMLPropName, "")
            ' The comparison ignores case, so an element whose content already equals the
            ' placeholder in any casing is left alone and its property keeps its value.
            If String.Compare(NewRuntimeValue, RuntimeName, True) <> 0 Then
                Properties(PropName).OverrideReadOnly(NewRuntimeValue)
                ' Replaces the element's content in the parsed document with the placeholder. The
                ' caller writes the changed XMLText back afterwards.
                ConfigDOM.GetElement(XMLPropName, "").InnerXml = RuntimeName
            End If
        End Sub

        ''' <summary>
        ''' Inserts an empty Column template into the Columns section by plain text search, not by
        ''' XML parsing. Nothing happens when Runtime_XML is empty.
        ''' </summary>
        Private Sub AddColumnTag()
            Dim XMLText As String = CType(Properties("Runtime_XML").Value, String)
            If XMLText <> "" Then
                Dim C1 As String, C3 As String, C4 As String, C5 As String, C2 As String
                C1 = "<Columns>"
                C2 = "</Columns>"
                C3 = "<Columns />"
                C4 = "<Column "
                C5 = vbCr & vbTab & vbTab & "<Column Name="""" Alias="""">" & vbCr
                C5 = C5 & vbTab & vbTab & vbTab & "<SQLStatement></SQLStatement>" & vbCr
                C5 = C5 & vbTab & vbTab & vbTab & "<SQLWhere></SQLWhere>" & vbCr
                C5 = C5 & vbTab & vbTab & vbTab & "<IDColumn></IDColumn>" & vbCr
                C5 = C5 & vbTab & vbTab & vbTab & "<CaptionColumn></CaptionColumn>" & vbCr
                C5 = C5 & vbTab & vbTab & vbTab & "<BrowseGUID></BrowseGUID>" & vbCr
                C5 = C5 & vbTab & vbTab & "</Column>" & vbCr
                Dim P1 As Integer, P2 As Integer
                ' InStr positions are 1-based, which is why the Substring calls below subtract 1.
                P1 = Microsoft.VisualBasic.InStr(XMLText, C3, CompareMethod.Text)
                If P1 > 0 Then
                    Dim NewXML As String
                    ' Example: in "x<Columns />y" P1 is 2, so D1 is "x", and D2 starts at index
                    ' 2+11-1=12 and is "y". The empty tag is replaced by an open/close pair around
                    ' the new block.
                    Dim D1 As String = XMLText.Substring(0, P1 - 1)
                    Dim D2 As String = XMLText.Substring(P1 + C3.Length - 1)
                    NewXML = D1 & C1 & C5 & vbTab & C2 & vbCr & D2
                    XMLText = NewXML
                Else
                    ' "<Column " with its trailing space does not match "<Columns>", so P2 finds
                    ' the first existing column element, not the section tag.
                    P1 = Microsoft.VisualBasic.InStr(XMLText, C1, CompareMethod.Text)
                    ' When columns already exist, the new block goes in front of the first one.
                    ' The two extra tabs re-indent the existing column that follows.
                    P2 = Microsoft.VisualBasic.InStr(XMLText, C4, CompareMethod.Text)
                    If P2 > 0 Then
                        'May be one or more column tags
                        C5 = C5 & vbTab & vbTab
                    Else
                        ' With no column inside, the block is inserted before "</Columns>" and a
                        ' single tab indents the closing tag.
                        C5 = C5 & vbTab
                        P2 = Microsoft.VisualBasic.InStr(XMLText, C2, CompareMethod.Text)
                    End If

                    ' Cuts right after "<Columns>": with P1=5, D1 is the first 5+9-1=13
                    ' characters, and D2 starts at the tag found by P2.
                    If P1 > 0 AndAlso P2 > 0 Then
                        Dim NewXML As String
                        Dim D1 As String = XMLText.Substring(0, P1 + C1.Length - 1)
                        Dim D2 As String = XMLText.Substring(P2 - 1)
                        NewXML = D1 & C5 & D2
                        XMLText = NewXML
                    Else
                        ' Neither an empty Columns tag nor an open tag plus an insertion point was
                        ' found, so the text is left unchanged and an exception is raised instead.
                        Throw New Exception("XML structure not well formed")
                    End If
                End If

                ' Assigning the property makes OnPropertyChanged regenerate Cube_DefinitionXML
                ' with the new column.
                Properties("Runtime_XML").Value = XMLText
            End If
        End Sub

        ''' <summary>
        ''' Default cube template. Every top-level setting and each Optimizations child is a
        ''' placeholder that OnPropertyChanged fills from the matching Runtime_ property.
        ''' </summary>
        Private Function InitXML() As String
            Dim S As String
            S = "<Cube Version=""1.0"">" & vbCr
            S = S & vbTab & "<SQLStatement>[{SQLStatement}]</SQLStatement>" & vbCr
            S = S & vbCr
            S = S & vbTab & "<SQLWhere>[{SQLWhere}]</SQLWhere>" & vbCr
            S = S & vbCr
            S = S & vbTab & "<TableNames>[{TableNames}]</TableNames>" & vbCr
            S = S & vbCr
            ' Columns starts empty; AddColumnTag expands this exact "<Columns />" text.
            S = S & vbTab & "<Columns />" & vbCr
            S = S & vbCr
            S = S & vbTab & "<Optimizations>" & vbCr
            S = S & vbCr
            S = S & vbTab & vbTab & "<BaseTableName>[{BaseTableName}]</BaseTableName>" & vbCr
            S = S & vbCr
            S = S & vbTab & vbTab & "<DropBaseTableStatement>[{DropBaseTableStatement}]</DropBaseTableStatement>" & vbCr
            S = S & vbCr
            S = S & vbTab & vbTab & "<CreateBaseTableStatement>[{CreateBaseTableStatement}]</CreateBaseTableStatement>" & vbCr
            S = S & vbCr
            S = S & vbTab & "</Optimizations>" & vbCr
            S = S & "</Cube>"
            Return S
        End Function

        ''' <summary>
        ''' Merges the row and column field names into one Hashtable keyed by name, so a field named
        ''' in both arrays appears once. Either array may be Nothing.
        ''' </summary>
        Private Function GetFields(ByVal Rows() As String, ByVal Columns() As String) As Hashtable
            Dim Result As New Hashtable
            Dim i As Integer, S As String
            If Not Rows Is Nothing Then
                For i = 0 To Rows.GetUpperBound(0)
                    S = Rows(i)
                    Result(S) = S
                Next i
            End If
            If Not Columns Is Nothing Then
                For i = 0 To Columns.GetUpperBound(0)
                    S = Columns(i)
                    Result(S) = S
                Next i
            End If
            Return Result
        End Function

        ''' <summary>
        ''' Strips the "expr as alias" column items of the cube's SELECT and removes every alias
        ''' found from Fields. The ByRef ExistingFields receives the column list with aliases
        ''' dropped, for use in GROUP BY. It stays unchanged when Fields is empty.
        ''' </summary>
        Private Function ReplaceExistingFields(ByVal Fields As Hashtable, ByRef ExistingFields As String) As Hashtable
            If Fields.Count > 0 Then
                Dim S1, S2, S As String
                Dim s_Select As String = Trim(CType(Properties("Runtime_SQLStatement").Value, String))

                Dim iFrom As Integer = 0, iUntil As Integer = 0
                ExistingFields = TableUtilities.GetColumnPart(s_Select, iFrom, iUntil)

                Dim Pos As Integer
                ' Everything up to and including a "*" is dropped, along with a leading comma, so
                ' only the explicitly listed items remain.
                Pos = ExistingFields.IndexOf("*")
                If Pos > -1 Then
                    ExistingFields = ExistingFields.Substring(Pos + 1).Trim
                End If
                If ExistingFields.StartsWith(",") Then
                    ExistingFields = ExistingFields.Substring(1)
                End If

                S1 = " as "
                ' Each pass removes the first " as alias" (case-insensitive) and loops until none
                ' is left. Example: "a as X, b as Y" becomes "a, b as Y" and then "a, b", and X
                ' and Y are removed from Fields.
                Dim IP As Integer = Microsoft.VisualBasic.InStr(ExistingFields, S1, CompareMethod.Text)
                While IP > 0
                    Dim P1, P2 As Integer
                    P1 = IP
                    S2 = ExistingFields.Substring(0, P1 - 1)
                    P2 = P1 + S1.Length - 1
                    S = ExistingFields.Substring(P2)

                    ' IP is 1-based while IndexOf is 0-based, so the search starts at the "a" of "
                    ' as ". That still lies before the comma that ends the alias.
                    P1 = ExistingFields.IndexOf(",", IP)
                    If P1 > -1 Then
                        S = ExistingFields.Substring(P2, P1 - P2).Trim()
                        ExistingFields = S2 & ExistingFields.Substring(P1)
                    Else
                        ' The alias was the last item, so the text before " as " is all that
                        ' remains. In this case the alias in S is not trimmed.
                        ExistingFields = S2
                    End If

                    ' A requested field that is already an alias in the SELECT is not added again
                    ' as a grouping column.
                    If Fields.ContainsKey(S) Then
                        Fields.Remove(S)
                    End If

                    IP = Microsoft.VisualBasic.InStr(ExistingFields, S1, CompareMethod.Text)
                End While
            End If
            Return Fields
        End Function

        ''' <summary>
        ''' Adds each item of the SELECT's column list to Fields: its alias when it has " as ",
        ''' otherwise the trimmed expression. For "a as X, b" the keys added are "X" and "b".
        ''' </summary>
        Private Sub AddExistingFields(ByVal Fields As Hashtable)
            Dim S, S1, S2, S3, s_Select As String
            Dim A() As String
            Dim i, P1 As Integer

            s_Select = Trim(CType(Properties("Runtime_SQLStatement").Value, String))

            Dim iFrom As Integer = 0, iUntil As Integer = 0
            S = TableUtilities.GetColumnPart(s_Select, iFrom, iUntil)

            Dim Pos As Integer
            Pos = S.IndexOf("*")
            If Pos > -1 Then
                S = S.Substring(Pos + 1).Trim
            End If
            If S.StartsWith(",") Then
                S = S.Substring(1)
            End If

            S1 = " as "
            ' Splitting on every comma also splits expressions that contain commas inside them,
            ' such as function arguments.
            A = Split(S, ",")
            For i = 0 To A.GetUpperBound(0)
                S = A(i).Trim()
                P1 = Microsoft.VisualBasic.InStr(S, S1, CompareMethod.Text)
                If P1 > 0 Then
                    S2 = S.Substring(P1 + S1.Length - 1)
                    S3 = S2
                Else
                    S3 = S
                End If
                ' Existing keys are skipped, because Hashtable.Add throws on a duplicate key.
                If Not Fields.ContainsKey(S3) Then
                    Fields.Add(S3, S3)
                End If
            Next i
        End Sub

        ''' <summary>
        ''' Returns the cube's SELECT with its stored WHERE text appended unwrapped, or the SELECT
        ''' alone when the WHERE is blank.
        ''' </summary>
        Public Function GetDataTableSQLStatement() As String
            Dim s_Where As String
            Dim Sql As String
            Dim s_Select As String = Trim(CType(Properties("Runtime_SQLStatement").Value, String))
            s_Where = Trim(CType(Properties("Runtime_SQLWhere").Value, String))
            If s_Where <> "" Then
                Sql = s_Select & " WHERE " & s_Where
            Else
                Sql = s_Select
            End If
            Return Sql
        End Function

        Public Function GetDataTableNames() As String
            Return Trim(CType(Properties("Runtime_TableNames").Value, String))
        End Function

        ''' <summary>
        ''' With no rows or columns, GetDataTable appends " WHERE 1=0", so this returns the result's
        ''' shape with no rows.
        ''' </summary>
        Public Function GetDataTableDefinition() As Table
            Return GetDataTable("", "", "", New String() {}, New String() {})
        End Function

        Public Function GetBaseTableName() As String
            Return Trim(CType(Properties("Runtime_BaseTableName").Value, String))
        End Function

        Public Function GetBaseTableDropStatement() As String
            Return Trim(CType(Properties("Runtime_DropBaseTableStatement").Value, String))
        End Function

        Public Function GetBaseTableCreateStatement() As String
            Return Trim(CType(Properties("Runtime_CreateBaseTableStatement").Value, String))
        End Function

        ''' <summary>
        ''' Builds and runs a grouped query: requested fields plus an optional
        ''' AggregateFunction(Aggregate), both WHERE parts ANDed, and GROUP BY over the requested
        ''' fields and the SELECT's own columns.
        ''' </summary>
        Public Function GetDataTable(ByVal AdditionalWhere As String, ByVal Aggregate As String, ByVal AggregateFunction As String, ByVal Rows() As String, ByVal Columns() As String) As Table
            Dim s_Select As String = Trim(CType(Properties("Runtime_SQLStatement").Value, String))
            Dim s_Where As String = Trim(CType(Properties("Runtime_SQLWhere").Value, String))
            AdditionalWhere = Trim(AdditionalWhere)

            Dim ExistingFields As String = ""

            ' With no requested fields, the cube SELECT runs unchanged except for " WHERE 1=0".
            ' Neither WHERE part is added, and no GROUP BY follows.
            Dim Fields As Hashtable = GetFields(Rows, Columns)
            If Fields.Count <= 0 Then
                s_Select = s_Select & " WHERE 1=0"
            Else
                ' Requested fields that are already aliases in the SELECT are dropped here, and
                ' ExistingFields receives that SELECT's columns for the GROUP BY.
                Fields = ReplaceExistingFields(Fields, ExistingFields)

                If Aggregate <> "" Then
                    ' For Aggregate "Amount" and AggregateFunction "SUM" this is "SUM(Amount) AS
                    ' Amount". A leading comma is added only when other fields come before it.
                    Dim F As String = AggregateFunction & "(" & Aggregate & ") AS " & Aggregate
                    If Fields.Count > 0 Then
                        F = ", " & F
                    End If
                    ' Fields is not modified between this copy and the one for GROUP BY, so both
                    ' list the fields in the same Hashtable order, which need not be the order of
                    ' Rows then Columns.
                    Dim S2(Fields.Count - 1) As String
                    Fields.Keys.CopyTo(S2, 0)
                    Dim iFrom As Integer = 0, iUntil As Integer = 0
                    If TableUtilities.GetColumnPart(s_Select, iFrom, iUntil) <> "" Then
                        ' The column list between iFrom and iUntil, as GetColumnPart reports them,
                        ' is replaced by the requested fields and the aggregate. Without an
                        ' aggregate, the SELECT's column list stays as written.
                        s_Select = s_Select.Substring(0, iFrom + 1) & " " & Join(S2, ", ") & F & " " & s_Select.Substring(iUntil)
                    End If
                End If
                ' Each part is wrapped in parentheses. With "A=1" and "B=2" the result is " WHERE
                ' (A=1) AND (B=2)"; with only one part it is " WHERE (A=1)".
                If s_Where <> "" OrElse AdditionalWhere <> "" Then
                    s_Select = s_Select & " WHERE "
                    If s_Where <> "" Then
                        s_Select = s_Select & "(" & s_Where & ")"
                        If AdditionalWhere <> "" Then
                            s_Select = s_Select & " AND (" & AdditionalWhere & ")"
                        End If
                    Else
                        s_Select = s_Select & "(" & AdditionalWhere & ")"
                    End If
                End If
            End If
            ' The requested fields come first in GROUP BY, followed by the SELECT's own columns
            ' with their aliases removed.
            If Fields.Count > 0 Then
                Dim S2(Fields.Count - 1) As String
                Fields.Keys.CopyTo(S2, 0)
                If ExistingFields.Length > 0 Then
                    s_Select = s_Select & " GROUP BY " & Join(S2, ", ") & ", " & ExistingFields
                Else
                    s_Select = s_Select & " GROUP BY " & Join(S2, ", ")
                End If
            ElseIf ExistingFields.Length > 0 Then
                s_Select = s_Select & " GROUP BY " & ExistingFields
            End If
            If Aggregate <> "" Then
                ' A "[{Aggregate}]" placeholder anywhere in the final SQL, matched in any casing,
                ' takes the aggregate field name.
                s_Select = Replace(s_Select, "[{Aggregate}]", Aggregate, , , CompareMethod.Text)
            End If

            Return GetTable(s_Select)
        End Function

        ''' <summary>
        ''' One filter column of the cube: its name, its alias and SQL settings from a Column
        ''' element, plus the Table loaded from that SQL.
        ''' </summary>
        Public Structure FilterColumn
            Public Name As String
            Public AliasName As String
            Public SQLStatement As String
            Public SQLWhere As String
            Public SQLFilterRestriction As String
            Public BrowseGUID As String
            Public Table As Table
            Public IDColumn As String
            Public CaptionColumn As String
        End Structure

        ''' <summary>
        ''' Reads every Column element from Runtime_XML, loads the lookup data of all columns that
        ''' have SQL in one GetTables call, and returns the columns in document order. On any error
        ''' it returns an empty array.
        ''' </summary>
        Public Function GetFilterColumns() As FilterColumn()
            Dim ColumnDefs As New ArrayList
            Try
                Dim FCube As XMLFile
                FCube = New XMLFile(CType(Properties("Runtime_XML").Value, String))

                Dim VirtualTables As Hashtable = New Hashtable()
                Dim VirtualTableDefs As SortedList = New SortedList()
                Dim VirtualTableIndex As Integer = 0
                Dim Node As System.Xml.XmlNode
                ' Only element children count, so whitespace and comment nodes between the columns
                ' are skipped.
                Node = FCube("Columns", "")
                For i As Integer = 0 To Node.ChildNodes.Count - 1
                    If TypeOf (Node.ChildNodes(i)) Is System.Xml.XmlElement Then
                        Dim NodeSuper As System.Xml.XmlElement
                        NodeSuper = CType(Node.ChildNodes(i), System.Xml.XmlElement)
                        Dim ColumnName As String
                        Dim ColumnAliasName As String = ""
                        ' Name and Alias are taken by attribute position, not by attribute name:
                        ' the first attribute is the name and any second one is the alias.
                        ColumnName = NodeSuper.Attributes(0).InnerText
                        If NodeSuper.Attributes.Count > 1 Then
                            ColumnAliasName = NodeSuper.Attributes(1).InnerText
                        End If

                        Dim BrowseGUID As String = FCube.GetString(FCube.GetElement("BrowseGUID", NodeSuper))

                        Dim IDColumn As String = FCube.GetString(FCube.GetElement("IDColumn", NodeSuper))
                        Dim CaptionColumn As String = FCube.GetString(FCube.GetElement("CaptionColumn", NodeSuper))
                        Dim SQLStatement As String = FCube.GetString(FCube.GetElement("SQLStatement", NodeSuper))
                        Dim SQLWhere As String = FCube.GetString(FCube.GetElement("SQLWhere", NodeSuper))
                        Dim SQLFilterRestriction As String = ""
                        ' SQLFilterRestriction is optional, so it is read only when the element
                        ' exists and otherwise stays "".
                        Dim NodeRestriction As System.Xml.XmlElement = FCube.GetElement("SQLFilterRestriction", NodeSuper)
                        If Not NodeRestriction Is Nothing Then
                            SQLFilterRestriction = FCube.GetString(NodeRestriction)
                        End If

                        ' A column query is its SQLStatement, with " WHERE (where)" added when
                        ' SQLWhere is set.
                        Dim SQLColumnQuery As String = SQLStatement
                        If SQLWhere <> "" Then
                            SQLColumnQuery = SQLColumnQuery & " WHERE (" & SQLWhere & ")"
                        End If
                        Dim NewColumn As FilterColumn
                        NewColumn = Nothing
                        NewColumn.Name = ColumnName
                        NewColumn.AliasName = ColumnAliasName
                        NewColumn.SQLStatement = SQLStatement
                        NewColumn.SQLWhere = SQLWhere
                        NewColumn.IDColumn = IDColumn
                        NewColumn.CaptionColumn = CaptionColumn
                        NewColumn.BrowseGUID = BrowseGUID
                        NewColumn.SQLFilterRestriction = SQLFilterRestriction
                        ' Only columns with a query are queued. VirtualTableIndex numbers the
                        ' queued ones 0, 1, 2… so the same key finds both the column and its
                        ' query.
                        If SQLColumnQuery <> "" Then
                            VirtualTables.Add(VirtualTableIndex, NewColumn)
                            VirtualTableDefs.Add(VirtualTableIndex, SQLColumnQuery)
                            VirtualTableIndex = VirtualTableIndex + 1
                        End If
                        ColumnDefs.Add(NewColumn)
                    End If
                Next i

                Dim VirtualTablesData() As Table
                Try
                    ' The queries are collected in key order, and the code reads result i as the
                    ' table for key i.
                    Dim VirtualTablesSQLStatements(VirtualTableDefs.Count - 1) As String
                    For i As Integer = 0 To VirtualTableDefs.Count - 1
                        VirtualTablesSQLStatements(i) = CType(VirtualTableDefs.GetByIndex(i), String)
                    Next
                    ' The rethrow keeps only the message. The outer handler turns it into a logged
                    ' error and an empty result.
                    VirtualTablesData = GetTables(VirtualTablesSQLStatements)
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try

                'Assign each column it's particular Table
                For Each Key As Object In VirtualTables.Keys
                    ' ColumnDef is a copy of the structure. IndexOf compares it by value with the
                    ' list entries to find the one to replace.
                    Dim ColumnDef As FilterColumn = CType(VirtualTables(Key), FilterColumn)
                    Dim ColumnRef As Integer = ColumnDefs.IndexOf(ColumnDef)
                    Dim Table As Table = VirtualTablesData(CType(Key, Integer))
                    ' A loaded table without an IDColumn gets a generated Long column named
                    ' "InternalID".
                    If Not Table Is Nothing AndAlso ColumnDef.IDColumn = "" Then
                        ColumnDef.IDColumn = "InternalID"
                        Table.Columns.Add(ColumnDef.IDColumn, BW2Global.DataTypeEnum.tLong)
                        Dim RC As Integer = Table.RowCount
                        For i As Integer = 0 To RC - 1
                            ' The IDs are distinct values near Long.MinValue: for RowCount 3 they
                            ' are Long.MinValue+4, +5 and +6.
                            Table.SetValue(i, ColumnDef.IDColumn, Long.MinValue + RC + i + 1)
                        Next i
                    End If
                    ColumnDef.Table = Table
                    ColumnDefs(ColumnRef) = ColumnDef
                Next Key

            Catch ex As Exception
                ' Any failure (missing Columns node, missing Name attribute, failed query)
                ' discards all columns, so callers get an empty array, never a partial one.
                ColumnDefs.Clear()
                Portal.Trace.Log(New Exception("Invalid XML - " & ex.Message), Me)
            End Try

            ' When the list is empty this declares Result(-1), which is an array of length zero.
            Dim Result(ColumnDefs.Count - 1) As FilterColumn
            ColumnDefs.CopyTo(Result)
            Return Result

        End Function

        ''' <summary>
        ''' Checks INFORMATION_SCHEMA.TABLES for the base table name. Single quotes in the name are
        ''' doubled inside the literal, and any non-empty result means the table exists.
        ''' </summary>
        Public Function BaseTableExists() As Boolean
            Return CStr(Portal.GetSQLValue("SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='" & Replace(GetBaseTableName(), "'", "''") & "'")) <> ""
        End Function

    End Class

End Namespace
