' Imports rows read through an OLE DB connection as new business items of one configured business
' object, driven by an XML configuration stored in the item's properties. ParseConfig turns that
' XML into property mappers, named relation mappings, filter statements and key-matching settings,
' and resets the per-run collections first. Import then opens the connection and records the
' result's column names in m_FileColumns and m_FileColumnMap, which ProcessDataLine needs. It
' feeds each row to ProcessDataLine, which resolves every destination value and queues the new
' item into a DBScript that is committed in batches. CheckSyntax runs the same parsing only to
' report required properties that have no mapping, and a Stop control click sets a flag that the
' row loop checks.
Option Strict On

Imports System.Data.OleDb
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports System.Xml
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos


Namespace SystemSolution

    Public Class ImportViaOLEDB
        Inherits BusinessItem


        ''' <summary>
        ''' One configured property mapping: the source column, the destination property, a default
        ''' (a literal or a "select " query), an optional transform query and an optional relation
        ''' mapping reference written as "MappingName.Something".
        ''' </summary>
        Private Class PropertyMapper
            Public SourceName As String
            Public DestinationName As String
            Public DefaultValue As String
            Public TransformSQL As String
            Public MapName As String
        End Class

        ''' <summary>
        ''' Lookup table built from a SQL result that translates a source value into a destination
        ''' value. It is filled lazily on first use through AssertInit.
        ''' </summary>
        Private Class Mapping
            Public Name As String
            Public SQL As String
            Public FromColumn As String
            Public ToColumn As String
            ''' <summary>
            ''' Keyed by the text of the from-column, with the text of the to-column as value. This
            ''' is a plain Hashtable, so keys match case-sensitively.
            ''' </summary>
            Public Map As New Hashtable()
            ''' <summary>
            ''' Becomes True only after Initialize returns without throwing, so a failed load is
            ''' retried on the next AssertInit call.
            ''' </summary>
            Private m_init As Boolean = False
            Public Sub New(ByVal name As String, ByVal sqlStm As String, fromCol As String, toCol As String)
                Me.Name = name
                SQL = sqlStm
                Me.FromColumn = fromCol
                Me.ToColumn = toCol
            End Sub
            ''' <summary>
            ''' Loads the SQL result through the item and rebuilds Map from it. When both column
            ''' names are empty, the first column supplies keys and the second supplies values; a
            ''' named column that is absent from the result throws.
            ''' </summary>
            Public Sub Initialize(bi As BusinessItem)
                Dim t As Table = bi.MapGetTable(SQL)
                If t.Columns.Count < 2 Then
                    Throw New ArgumentException("Invalid Mapping: at least 2 columns expected")
                End If
                ' Default column positions, used when FromColumn or ToColumn is empty.
                Dim fromColumnI As Integer = 0, toColumnI As Integer = 1
                Map.Clear()
                If FromColumn <> "" Then
                    ' The column collection's default member is used here as an existence test for
                    ' the configured name.
                    If t.Columns(FromColumn) Then
                        fromColumnI = t.Columns.Column(FromColumn).Index
                    Else
                        Throw New ArgumentException("Invalid Mapping: FromColumn '" & FromColumn & "' not found in SQL result.")
                    End If
                End If
                If ToColumn <> "" Then
                    If t.Columns(ToColumn) Then
                        toColumnI = t.Columns.Column(ToColumn).Index
                    Else
                        Throw New ArgumentException("Invalid Mapping: ToColumn '" & ToColumn & "' not found in SQL result.")
                    End If
                End If
                ' When several rows share the same from-value, the last row read wins, because the
                ' indexer overwrites.
                For i As Integer = 0 To t.RowCount - 1
                    Map(CStr(t.GetValue(i, fromColumnI))) = CStr(t.GetValue(i, toColumnI))
                Next
            End Sub
            ''' <summary>
            ''' Guards Initialize so that the table query runs once per Mapping instance.
            ''' ParseConfig creates new Mapping objects on every parse, so each import reloads its
            ''' tables.
            ''' </summary>
            Sub AssertInit(bi As BusinessItem)
                If Not m_init Then
                    Initialize(bi)
                    m_init = True
                End If
            End Sub
        End Class

        ''' <summary>
        ''' GUID of the business object whose items are created. It is set by OnCreate or
        ''' SetConfiguration and used to fetch the BusinessObjectInfo during parsing and row
        ''' processing.
        ''' </summary>
        Private m_BusinessObjectGuid As String = ""
        Private m_ConfigXML As String = ""

        ''' <summary>
        ''' Opened by Import after parsing and closed in its Finally block. GetOLEDBValue needs it
        ''' open.
        ''' </summary>
        Private m_oledbc As OleDbConnection

        Private m_OLEDBConnectString As String = ""
        Private m_OLEDBSQLSelect As String = ""

        ''' <summary>
        ''' Both ExecuteOnServer and UseDirectMatches accept on, yes, 1, -1 or true,
        ''' case-insensitively; any other text leaves them off.
        ''' </summary>
        Private m_ExecuteOnServer As Boolean = False
        ''' <summary>
        ''' Number of saved items between intermediate commits. Zero disables intermediate commits,
        ''' so everything is committed once at the end.
        ''' </summary>
        Private m_CommitEveryNItems As Integer = 100

        ''' <summary>
        ''' Keys of items that already exist locally, loaded from the KeyMatching LocalSQL. A row
        ''' whose key-column text is found here is skipped.
        ''' </summary>
        Private m_Keys As New Hashtable()

        ''' <summary>
        ''' Relation mappings by name; the lookup ignores case.
        ''' </summary>
        Private m_Mappings As Hashtable = Specialized.CollectionsUtil.CreateCaseInsensitiveHashtable()


        Private m_LocalKeysSelect As String = ""
        Private m_LocalKeysSourceField As String = ""

        ''' <summary>
        ''' Set by a Stop click and checked after each processed row, so the current row always
        ''' finishes first.
        ''' </summary>
        Private m_stop As Boolean = False
        ''' <summary>
        ''' Counts items queued for saving in the current run. It drives batch commits and the final
        ''' created-items message, and it stays 0 in a dry run.
        ''' </summary>
        Private m_count As Integer = 0

        ''' <summary>
        ''' Lower-cased source column name mapped to its ordinal in the reader. If two names differ
        ''' only in case, the later ordinal wins.
        ''' </summary>
        Private m_FileColumnMap As New Hashtable()
        ''' <summary>
        ''' Source column names in reader order, index-aligned with the data array passed to
        ''' ProcessDataLine.
        ''' </summary>
        Private m_FileColumns() As String
        ''' <summary>
        ''' Lower-cased destination property name to its list of PropertyMappers; several mappers
        ''' may share one destination.
        ''' </summary>
        Private m_propMap As New MultiValueHashtable(False)
        ''' <summary>
        ''' Lower-cased source column name to the lower-cased destination names it feeds.
        ''' ProcessDataLine uses it to find the destinations for each column.
        ''' </summary>
        Private m_ColumnPropMap As New MultiValueHashtable(False)
        ''' <summary>
        ''' Filter statements. If any of them yields a non-null value for a row, that row is not
        ''' imported.
        ''' </summary>
        Private m_filter As New ArrayList()

        ''' <summary>
        ''' When on, a column without a configured mapper is imported into the property of the same
        ''' name, if the business object has such a property.
        ''' </summary>
        Private m_useDirectMatches As Boolean = False


        ''' <summary>
        ''' Dry-run flag: when set, no items are created or saved and each resolved value is written
        ''' to the console instead.
        ''' </summary>
        Private m_bDummy As Boolean

        ''' <summary>
        ''' Returns the inner text of the child selected by name, or defaultval when the node or
        ''' that child is missing. An element that is present but empty yields an empty string, not
        ''' the default.
        ''' </summary>
        Private Function GetXmlValue(ByVal node As XmlNode, ByVal name As String, ByVal defaultval As String) As String
            If node Is Nothing Then Return defaultval
            node = node.SelectSingleNode(name)
            If node Is Nothing Then Return defaultval
            Return node.InnerText
        End Function


        ''' <summary>
        ''' Lets the user pick a CSV or text file and returns its path, or Nothing when the dialog
        ''' is cancelled.
        ''' </summary>
        Private Function GetFilePath() As String
            Dim fd As New OpenFileDialog
            fd.AddExtension = True
            fd.CheckFileExists = True
            fd.CheckPathExists = True
            fd.DereferenceLinks = True
            fd.Filter = "CSV Files(*.csv;*.txt)|*.csv;*.txt|All files (*.*)|*.*"

            If fd.ShowDialog() = DialogResult.OK Then
                Return fd.FileName
            Else
                Return Nothing
            End If

        End Function

        ''' <summary>
        ''' Empties the collections that ParseConfig rebuilds. m_ValueCache, m_FileColumns and the
        ''' scalar settings are not touched here.
        ''' </summary>
        Private Sub Clear()
            Me.m_propMap.Clear()
            Me.m_filter.Clear()
            Me.m_FileColumnMap.Clear()
            Me.m_ColumnPropMap.Clear()
            m_Mappings.Clear()
            m_Keys.Clear()
        End Sub

        ''' <summary>
        ''' Reads every setting from the configuration XML into the fields. With informationMsgBox
        ''' True it shows the required-property warnings; otherwise it only throws when msgError is
        ''' not empty.
        ''' </summary>
        Private Sub ParseConfig(ByVal xmlDoc As XmlDocument, ByVal informationMsgBox As Boolean)

            Clear()

            ' With any other root element, parsing stops silently here, leaving all mappings
            ' empty.
            If xmlDoc.DocumentElement.Name <> "Import" Then Exit Sub

            m_useDirectMatches = False
            Try
                Dim v As String = Me.GetXmlValue(xmlDoc.DocumentElement, "UseDirectMatches", "off").ToLower(System.Globalization.CultureInfo.InvariantCulture)
                If v = "on" OrElse v = "yes" OrElse v = "1" OrElse v = "-1" OrElse v = "true" Then
                    m_useDirectMatches = True
                End If
            Catch
            End Try


            m_ExecuteOnServer = False
            Try
                Dim v As String = Me.GetXmlValue(xmlDoc.DocumentElement, "ExecuteOnServer", "off").ToLower(System.Globalization.CultureInfo.InvariantCulture)
                If v = "on" OrElse v = "yes" OrElse v = "1" OrElse v = "-1" OrElse v = "true" Then
                    m_ExecuteOnServer = True
                End If
            Catch
            End Try

            ' A missing CommitEvery yields 100. Text that CInt cannot convert yields 0, meaning a
            ' single commit at the end.
            Try
                Dim sval As String = Me.GetXmlValue(xmlDoc.DocumentElement, "CommitEvery", "100")
                m_CommitEveryNItems = CInt(sval)
            Catch ex As Exception
                m_CommitEveryNItems = 0
            End Try

            m_LocalKeysSelect = ""
            Try
                ' When there is no KeyMatching element, SelectSingleNode returns Nothing and
                ' GetXmlValue returns the empty default, which turns key matching off.
                m_LocalKeysSelect = Me.GetXmlValue(xmlDoc.DocumentElement.SelectSingleNode("KeyMatching"), "LocalSQL", "")
            Catch ex As Exception
                m_LocalKeysSelect = ""
            End Try
            m_LocalKeysSourceField = ""
            Try
                m_LocalKeysSourceField = Me.GetXmlValue(xmlDoc.DocumentElement.SelectSingleNode("KeyMatching"), "Source", "")
            Catch ex As Exception
                m_LocalKeysSourceField = ""
            End Try
            Try
                m_Mappings.Clear()

                ' RelationMappings is optional: when it is missing, the NullReferenceException is
                ' swallowed below and m_Mappings stays empty. Only RelationMapping elements are
                ' read, and a later mapping with the same name replaces an earlier one.
                Dim nodes As XmlNodeList = xmlDoc.DocumentElement.SelectSingleNode("RelationMappings").ChildNodes
                For Each node As XmlNode In nodes
                    If TypeOf node Is XmlComment Then Continue For
                    If TypeOf node Is XmlElement Then
                        If DirectCast(node, XmlElement).Name <> "RelationMapping" Then Continue For
                    Else
                        Continue For
                    End If

                    Dim name As String = GetXmlValue(node, "Name", "")
                    Dim sql As String = GetXmlValue(node, "SelectSQL", "")
                    Dim fromCol As String = GetXmlValue(node, "FromColumn", "")
                    Dim toCol As String = GetXmlValue(node, "ToColumn", "")

                    Dim m As New Mapping(name, sql, fromCol, toCol)
                    m_Mappings(m.Name) = m
                Next

            Catch
            End Try

            ' An empty connect string or select statement is not checked here; it only fails once
            ' Import opens or queries the connection.
            m_OLEDBConnectString = Me.GetXmlValue(xmlDoc.DocumentElement, "OLEDBConnectString", "")
            m_OLEDBSQLSelect = Me.GetXmlValue(xmlDoc.DocumentElement, "OLEDBSQLSelect", "")


            Dim nodes2 As XmlNodeList
            Dim node2 As XmlNode
            ' PropertyMappings is mandatory: a missing element raises a NullReferenceException
            ' that is not caught here, and both callers wrap it as a parse failure. Every
            ' non-comment child becomes a mapper, whatever its element name.
            nodes2 = xmlDoc.DocumentElement.SelectSingleNode("PropertyMappings").ChildNodes
            For Each node2 In nodes2
                If TypeOf node2 Is XmlComment Then Continue For
                Dim dstn As String = GetXmlValue(node2, "Destination", "")
                Dim srcn As String = GetXmlValue(node2, "Source", "")
                Dim defaul As String = Me.GetXmlValue(node2, "Default", "")
                Dim transSQL As String = Me.GetXmlValue(node2, "TransformSQL", "")
                Dim usemap As String = Me.GetXmlValue(node2, "UseMap", "")
                Dim pm As New PropertyMapper()
                pm.DestinationName = dstn
                pm.SourceName = srcn
                pm.DefaultValue = defaul
                pm.TransformSQL = transSQL
                pm.MapName = usemap

                ' Add appends, so two mappers with the same destination both stay registered under
                ' that name.
                m_propMap.Add(pm.DestinationName.ToLower(System.Globalization.CultureInfo.InvariantCulture), pm)
                ' A mapper with an empty Source is registered under the key "". ProcessDataLine
                ' picks up such mappers separately on every row.
                m_ColumnPropMap(pm.SourceName.ToLower(System.Globalization.CultureInfo.InvariantCulture)) = pm.DestinationName.ToLower(System.Globalization.CultureInfo.InvariantCulture)

            Next

            ' FilterSQLs is optional: each non-comment child's inner text becomes one filter
            ' statement, and a missing element leaves the list empty.
            m_filter.Clear()
            Try
                nodes2 = xmlDoc.DocumentElement.SelectSingleNode("FilterSQLs").ChildNodes
                For Each node2 In nodes2
                    If TypeOf node2 Is XmlComment Then Continue For
                    Dim s As String = node2.InnerText
                    m_filter.Add(s)
                Next
            Catch
            End Try


            ' Checks that each required property of the target object has a mapper with the same
            ' lower-cased destination name. Direct matches are not considered, because the source
            ' columns are unknown until Import runs.
            Dim boi As BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(m_BusinessObjectGuid)
            Dim i As Integer
            Dim msg As String = ""
            Dim msgError As String = ""
            Dim mbs As MessageBoxStyle = MessageBoxStyle.Information
            For i = 0 To boi.PropertyInfos.Count - 1
                If boi.PropertyInfos(i).m_RequiresValue AndAlso Not m_propMap.ContainsKey(boi.PropertyInfos(i).m_Name.ToLower(System.Globalization.CultureInfo.InvariantCulture)) Then
                    msg &= "Warning: " & boi.PropertyInfos(i).m_Name & " is required." & vbCrLf
                    If mbs <> MessageBoxStyle.Critical Then
                        mbs = MessageBoxStyle.Exclamation
                    End If
                End If
            Next

            ' For a syntax check, the collected text (or "Configuration OK" when it is empty) is
            ' shown through the interactive service, with the exclamation style whenever any
            ' warning was added.
            If informationMsgBox Then
                msg = msgError & msg
                If msg = "" Then msg = "Configuration OK"
                Dim it As IInteractive = Nortavex.ContainerFactory.GetItem(Of IInteractive)(Nothing)
                it.Init(Me)
                Dim sci As New ShowInformationInfo() With
                    {
                        .Message = msg,
                        .Title = "Configuration Check",
                        .IsExclamation = (mbs <> MessageBoxStyle.Information)
                    }
                it.ShowInformation(sci)
            Else
                If msgError <> "" Then
                    Throw New BW2Global.BW2Exception(msgError)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Parses the current configuration property and reports the result to the user. A load or
        ''' parse failure reaches the caller as a SolutionImportException carrying only the message
        ''' text.
        ''' </summary>
        <CallableAction(CallableActionMode.None)>
        Public Sub CheckSyntax()

            ' Re-reads the configuration from the property, overwriting whatever SetConfiguration
            ' stored.
            m_ConfigXML = CStr(Properties("XMLConfiguration_ConfigXML").Value())
            Dim configXml As String = m_ConfigXML
            Dim xmlDoc As New XmlDocument()
            Me.ExecuteAsInteractive(Of IInteractive)(Sub(ByVal i As IInteractive)
                                                         Try
                                                             xmlDoc.LoadXml(configXml)

                                                             Try
                                                                 ParseConfig(xmlDoc, True)
                                                             Catch ex As Exception
                                                                 Throw New BW2Global.BW2Exception("Unable to parse Mapping Configuration", ex)
                                                             End Try
                                                         Catch ex As Exception
                                                             Throw New BusinessObjects.SolutionImportException(ex.Message)
                                                         End Try
                                                     End Sub, Nothing)
        End Sub

        ''' <summary>
        ''' Caches results of TransformSQL queries and "select " defaults, keyed by the SQL text
        ''' after placeholder replacement. The item itself is stored as a marker for a query that
        ''' returned Nothing, so that query is not run again. Clear does not reset it, so entries
        ''' outlive a single import on the same instance.
        ''' </summary>
        Private m_ValueCache As New Hashtable()

        ''' <summary>
        ''' Writes a console line of the form "&lt;lineno&gt; &lt;msg&gt;". The "###0" format adds
        ''' no padding, so row 7 prints as "7 Error: ...".
        ''' </summary>
        Private Sub LogDataline(lineno As Integer, msg As String)
            Console.WriteLine((Strings.Format(lineno, "###0") & " " & msg))
        End Sub

        ''' <summary>
        ''' Splits one delimited text line into fields, honouring double-quoted fields with "" as an
        ''' escaped quote. For example a;"b;c";"x""y" gives a, b;c and x"y. num -2 returns all
        ''' fields, -1 drops trailing empty fields, and a positive num truncates the result or pads
        ''' it with "" to exactly num fields.
        ''' </summary>
        Private Function GetFields(ByVal line As String, Optional ByVal num As Integer = -2, Optional ByVal delimiters As String = ";") As String()
            Dim inquate As Boolean = False
            Dim gotquate As Boolean = False
            Dim skipnext As Boolean = False
            Dim temp As String
            ' Sized to the line length, which is enough to hold every field that a delimiter can
            ' close.
            Dim str(line.Length - 1) As String
            Dim j As Integer = 0

            Dim i As Integer
            For i = 0 To line.Length - 1
                Select Case line.Chars(i)
                    ' A line break outside quotes ends parsing; inside quotes it becomes part of
                    ' the field.
                    Case ControlChars.Cr, ControlChars.Lf
                        If Not inquate Then Exit For
                        temp &= CStr(line.Chars(i))
                    Case Chr(34) 'Chr(34) = "
                        If inquate Then
                            If skipnext Then
                                skipnext = False
                            Else
                                ' A quote inside a quoted field that is followed by another quote
                                ' is an escaped quote: one quote is kept and skipnext swallows the
                                ' second. Any other quote closes the field.
                                If i < line.Length - 1 Then
                                    If line.Chars(i + 1) = Chr(34) Then
                                        temp &= """"
                                        skipnext = True
                                    Else
                                        inquate = False
                                    End If
                                Else
                                    inquate = False
                                End If
                            End If
                        Else
                            ' A quote opens a quoted field only when it is the first character of
                            ' the field. Elsewhere it is kept literally.
                            If temp = "" Then
                                inquate = True
                                gotquate = True
                            Else
                                temp &= CStr(line.Chars(i))
                                skipnext = True
                            End If
                        End If
                    Case Else
                        If delimiters.IndexOf(line.Chars(i)) >= 0 Then
                            skipnext = False
                            If inquate Then
                                temp &= CStr(line.Chars(i))
                            Else
                                ' Unquoted fields are trimmed at both ends; quoted fields keep
                                ' their spaces.
                                If gotquate = False Then
                                    temp = temp.Trim()
                                End If
                                str(j) = temp
                                j += 1
                                temp = ""
                                gotquate = False
                            End If
                        Else
                            skipnext = False
                            temp &= CStr(line.Chars(i))
                        End If
                End Select
            Next i

            If gotquate = False Then
                temp = temp.Trim()
            End If
            ' A trailing empty field is not stored, so "a;" yields one field with num -2.
            If temp <> "" Then 'do last entry
                str(j) = temp
                j += 1
                temp = ""
                gotquate = False
            End If

            If num = -2 Then ' all fields
                num = j
            ElseIf num = -1 Then ' trim fields at end

                num = j
                Do Until num <= 0
                    If str(num - 1) <> "" Then Exit Do
                    num -= 1
                Loop
            End If
            ' Cuts the buffer to the requested count. When num is larger than the number of parsed
            ' fields, the loop below fills the extra slots with "".
            ReDim Preserve str(num - 1)
            If num > j Then
                For i = j To num - 1
                    str(i) = ""
                Next
            End If
            Return str
        End Function

        ''' <summary>
        ''' Converts text into a SQL literal for the property's data type and returns the typed
        ''' value through obj. For example, tString "O'Brien" returns 'O''Brien', tInteger "12"
        ''' returns 12, and an empty tDecimal, tInteger or tGUID returns NULL with obj Nothing. Text
        ''' that cannot be converted for the type throws a BW2Exception.
        ''' </summary>
        Private Function ValidateSQL(ByVal s As String, ByVal DataType As BusinessProperty.BusinessPropertyDataTypeEnum, ByRef obj As Object) As String

            Select Case DataType
                Case BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal

                    If s = "" Then
                        obj = Nothing
                        Return "NULL"
                    Else
                        ' CDec parses with the current culture, while the literal is written with
                        ' the invariant culture, so "1,5" under a comma-decimal culture becomes
                        ' 1.5.
                        obj = CDec(s)
                        Return CDec(obj).ToString(System.Globalization.CultureInfo.InvariantCulture)
                    End If
                Case BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, BusinessProperty.BusinessPropertyDataTypeEnum.tID
                    If s = "" Then
                        obj = Nothing
                        Return "NULL"
                    Else
                        obj = CLng(s)
                        Return CStr(obj)
                    End If
                Case BusinessProperty.BusinessPropertyDataTypeEnum.tString
                    ' For strings, empty text stays an empty literal '' and is not turned into
                    ' NULL.
                    obj = s
                    Return "'" & Replace(s, "'", "''") & "'"
                Case BusinessProperty.BusinessPropertyDataTypeEnum.tGUID
                    If s = "" Then
                        obj = Nothing
                        Return "NULL"
                    Else
                        obj = s
                        Return "'" & Replace(s, "'", "''") & "'"
                    End If
                Case BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean
                    If s = "" Then
                        obj = Nothing
                        Return "NULL"
                    End If
                    ' Only 1, 0, true and false are accepted, the last two case-insensitively; any
                    ' other text falls through to the exception at the end.
                    If s = "1" Then
                        obj = True
                        Return s
                    ElseIf s = "0" Then
                        obj = False
                        Return s
                    End If
                    If s.ToLower(System.Globalization.CultureInfo.InvariantCulture) = "true" Then
                        obj = True
                        Return "1"
                    ElseIf s.ToLower(System.Globalization.CultureInfo.InvariantCulture) = "false" Then
                        obj = False
                        Return "0"
                    End If
                Case BusinessProperty.BusinessPropertyDataTypeEnum.tDate
                    If IsDate(s) Then
                        Dim d As Date = CDate(s)
                        obj = d
                        ' A date with zero ticks (Date.MinValue) is stored as NULL. Any other date
                        ' becomes an ODBC timestamp escape such as { ts '2001-02-03 04:05:06' }.
                        ' Empty text is not a date, so it throws.
                        If d.Ticks <> 0 Then
                            Return "{ ts '" & Format$(CDate(s), "yyyy-MM-dd HH:mm:ss") & "' } "
                        Else
                            obj = Nothing
                            Return "NULL"
                        End If
                    End If
            End Select
            Throw New BW2Global.BW2Exception("cant convert: '" & s & "' to " & DataType.ToString)
        End Function


        ''' <summary>
        ''' Runs every statement as a select-first query in a single DBScript execution and returns
        ''' their values in the same order. An empty array throws.
        ''' </summary>
        Private Function GetValuesSQL(ByVal Statements() As String) As Object()
            If Statements.Length = 0 Then Throw New Exception("no statements available !")
            Dim dbs As DBScript = Portal.CreateDBScript()
            dbs.AutomaticCacheUpdate = False
            Dim i As Integer
            For i = 0 To Statements.GetUpperBound(0)
                ' Each statement goes through ReplaceSQL again without a value table, after the
                ' caller has already replaced its placeholders.
                dbs.AddSelectFirstOf("query_" & CStr(i), ReplaceSQL(Statements(i), False, Nothing, False))
            Next
            Dim rs As ResultSet = dbs.Execute()
            Dim rv(Statements.GetUpperBound(0)) As Object
            For i = 0 To rv.GetUpperBound(0)
                rv(i) = rs.GetValue("query_" & CStr(i))
            Next
            Return rv
        End Function


        ''' <summary>
        ''' Single-statement form of GetValuesSQL, used for "select " default values.
        ''' </summary>
        Private Function GetValueSQL(ByVal Statement As String) As Object
            Dim dbs As DBScript = Portal.CreateDBScript()
            dbs.AutomaticCacheUpdate = False

            dbs.AddSelectFirstOf("query", ReplaceSQL(Statement, False, Nothing, False))
            Dim rs As ResultSet = dbs.Execute()
            Return rs.GetValue("query")
        End Function

        ''' <summary>
        ''' Turns one source row into a new item queued on dbs. It fills colldata with the
        ''' placeholders that ReplaceSQL substitutes into filter, transform and default statements,
        ''' works out a value per mapped destination, and either saves the item into dbs or, in a
        ''' dry run, prints the values. Any error is logged with lineno and rethrown, which aborts
        ''' the whole import.
        ''' </summary>
        Private Sub ProcessDataLine(ByVal lineno As Integer, ByVal data() As Object, ByVal dbs As DBScript)
            Try
                Dim boi As BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(m_BusinessObjectGuid)

                ' Holds placeholder values: Item_BOID and Item_Guid, OriginalSource.<column>,
                ' Source.<column> and Destination.Item_BOID.
                Dim colldata As Hashtable = Specialized.CollectionsUtil.CreateCaseInsensitiveHashtable() ' case insensitive keys

                ' Typed value per column index. ValidateSQL fills it for plain mappings; for
                ' transform and map mappings it holds the right-trimmed raw text.
                Dim values() As Object = New Object(data.GetUpperBound(0)) {}
                Dim propMapList As New ArrayList()

                colldata.Add("Item_BOID", CStr(boi.ID))
                colldata.Add("Item_Guid", boi.GUID)

                ' Key matching: the configured Source column's value is looked up in m_Keys, and a
                ' row whose key already exists locally is skipped before any mapping work. A null
                ' key is checked as "".
                Dim loInt As Integer = -1
                If m_LocalKeysSourceField <> "" Then
                    loInt = CInt(m_FileColumnMap(m_LocalKeysSourceField.ToLower(System.Globalization.CultureInfo.InvariantCulture)))
                End If
                If loInt >= 0 Then
                    If m_Keys.ContainsKey(CStr(data(loInt)) & "") Then Exit Sub
                End If


                Dim i As Integer
                For i = 0 To data.GetUpperBound(0)
                    Dim value As String = Nothing
                    ' Destinations that this source column feeds according to the configuration.
                    Dim a As ArrayList = m_ColumnPropMap.ItemArrayList(m_FileColumns(i).ToLower(System.Globalization.CultureInfo.InvariantCulture))
                    If Not a Is Nothing Then
                        For Each dp As String In a
                            If m_propMap.ContainsKey(dp) Then

                                ' OriginalSource.<column> holds the unconverted text with single
                                ' quotes doubled. Source.<column> below holds the SQL literal, or
                                ' the raw text with single quotes doubled when a map is used.
                                colldata("OriginalSource." & m_FileColumns(i)) = Replace(CStr(data(i)) & "", "'", "''")

                                ' Every mapper of this destination is processed with the current
                                ' column's text. The value actually assigned later is read from
                                ' the mapper's own source column through values.
                                For Each pm As PropertyMapper In m_propMap.ItemArrayList(dp)
                                    ' Destinations that the business object does not have are
                                    ' dropped and leave value as Nothing.
                                    If boi.PropertyInfos.KeyExists(pm.DestinationName) Then
                                        value = CStr(data(i)) & ""
                                        ' Only trailing spaces are removed; leading spaces remain
                                        ' part of the value.
                                        value = Strings.RTrim(value)
                                        values(i) = value
                                        ' Three forms of Source.<column>: a plain mapping gets the
                                        ' typed SQL literal; a map mapping gets the raw text with
                                        ' quotes doubled; a transform mapping gets a quoted string
                                        ' literal. For example, "O'Neil " becomes 'O''Neil' for a
                                        ' transform.
                                        If pm.TransformSQL = "" Then
                                            If pm.MapName = "" Then
                                                value = ValidateSQL(value, boi.PropertyInfos(pm.DestinationName).m_DataType, values(i))
                                            Else
                                                value = Replace(value, "'", "''")
                                            End If
                                        Else
                                            value = "'" & Replace(value, "'", "''") & "'"
                                        End If

                                        propMapList.Add(pm)
                                    Else
                                        value = Nothing
                                    End If
                                Next
                            End If
                        Next
                    Else ' this Property is not mapped from Source to Destination
                        ' Direct match: an unmapped column whose name equals a property name is
                        ' converted by its data type and queued like a plain mapping. This branch
                        ' is taken on every row, because m_ColumnPropMap is not updated.
                        If m_useDirectMatches AndAlso boi.PropertyInfos.KeyExists(m_FileColumns(i)) Then
                            Dim pm As New PropertyMapper()
                            pm.SourceName = m_FileColumns(i)
                            pm.DestinationName = m_FileColumns(i)
                            pm.TransformSQL = ""
                            pm.DefaultValue = ""
                            m_propMap(pm.SourceName.ToLower(System.Globalization.CultureInfo.InvariantCulture)) = pm
                            value = Strings.RTrim(CStr(data(i)) & "")
                            value = ValidateSQL(value, boi.PropertyInfos(pm.DestinationName).m_DataType, values(i))
                            propMapList.Add(pm)
                        Else
                            value = Nothing '  not to be used...
                        End If
                    End If
                    ' Source.<column> is only defined for columns that produced a value, so
                    ' statements that reference an unmapped column keep their placeholder.
                    If Not value Is Nothing Then
                        colldata("Source." & m_FileColumns(i)) = value
                    Else
                        ' Unmapped columns are reported only when lineno is 1, so the message
                        ' appears once per import and not for every row.
                        If lineno = 1 Then
                            Me.LogDataline(lineno, "Unable to map " & m_FileColumns(i))
                        End If
                    End If
                Next

                ' Mappers without a Source column (pure defaults or transforms based on other
                ' placeholders) are added on every row.
                Dim en As IDictionaryEnumerator = m_propMap.GetEnumerator()
                While en.MoveNext()
                    Dim de As DictionaryEntry = CType(en.Current, DictionaryEntry)
                    For Each pm As PropertyMapper In CType(de.Value, ArrayList)
                        If pm.SourceName = "" Then
                            propMapList.Add(pm)
                        End If
                    Next
                End While

                ' A row with nothing to assign creates no item and does not count.
                If propMapList.Count > 0 Then
                    ' All filters run in one batch after placeholder replacement. The first filter
                    ' returning a non-null value stops the row before any item is created.
                    If m_filter.Count > 0 Then
                        Dim stms(m_filter.Count - 1) As String
                        For i = 0 To m_filter.Count - 1
                            Dim stm As String = CStr(m_filter.Item(i))
                            stms(i) = ReplaceSQL(stm, False, colldata, False)
                        Next
                        Dim values2() As Object = GetValuesSQL(stms)
                        If (Not values2 Is Nothing) OrElse values2.Length > 0 Then
                            For i = 0 To values2.Length - 1
                                If Not values2(i) Is Nothing Then
                                    Exit Sub ' RECORD IS NOT TO BE INSERTED - FILTER MATCHED !
                                End If
                            Next
                        End If
                    End If

                    ' In a dry run bi1 stays Nothing, and the value loop below only prints.
                    Dim bi1 As BusinessItem = Nothing
                    If Not m_bDummy Then
                        bi1 = Me.CreateItem(boi.GUID, True)
                    End If

                    For Each pm As PropertyMapper In propMapList
                        Dim v As Object = Nothing

                        ' The starting value is the typed value of the mapper's source column;
                        ' transform, map or default handling may replace it.
                        If pm.SourceName <> "" Then
                            v = values(CInt(m_FileColumnMap(pm.SourceName.ToLower(System.Globalization.CultureInfo.InvariantCulture))))
                        End If

                        ' Destination.Item_BOID gives statements the ID of the business object
                        ' that a browse property refers to, or "" for properties that are not
                        ' browse references.
                        If boi.PropertyInfos(pm.DestinationName).m_BrowseGUID = "" Then
                            colldata("Destination.Item_BOID") = ""
                        Else
                            Dim browseBoi As BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(boi.PropertyInfos(pm.DestinationName).m_BrowseGUID)
                            colldata("Destination.Item_BOID") = CStr(browseBoi.ID)
                        End If

                        ' Precedence: TransformSQL, then UseMap, then Default. Transform results
                        ' are cached by their final SQL text, so identical lookups across rows hit
                        ' the database once.
                        If pm.TransformSQL <> "" Then
                            Dim sql As String
                            sql = ReplaceSQL(pm.TransformSQL, False, colldata, False)
                            If m_ValueCache.ContainsKey(sql) Then
                                v = m_ValueCache(sql)
                                If v Is Me Then
                                    v = Nothing
                                End If
                            Else
                                v = GetSQLValue(sql)
                                If v Is Nothing Then
                                    m_ValueCache(sql) = Me
                                Else
                                    m_ValueCache(sql) = v
                                End If
                            End If
                        ElseIf pm.MapName <> "" Then

                            ' Only the part before the dot selects the mapping. The lookup key is
                            ' the text of the mapper's own source column, and a key missing from
                            ' the table yields Nothing.
                            Dim s() As String = Strings.Split(pm.MapName, ".")
                            If s.Length = 2 Then
                                Dim m As Mapping = CType(m_Mappings(s(0)), Mapping)
                                If m Is Nothing Then
                                    Throw New System.ArgumentException("Unknown mapping named '" & s(0) & "'")
                                End If

                                ' The mapping table is loaded on first use. For example, UseMap
                                ' "Country.Code" with column text "DE" loads the Country table
                                ' once and assigns Map("DE").
                                m.AssertInit(Me)

                                v = m.Map(CStr(values(CInt(m_FileColumnMap(pm.SourceName.ToLower(System.Globalization.CultureInfo.InvariantCulture))))) & "")

                            Else
                                Throw New System.ArgumentException("Mapping configuration wrong: use 'MappingName.SourcePropertyName'")
                            End If
                        Else
                            ' Defaults apply only when the value is still Nothing, which is the
                            ' case for a null column or empty text of a non-string type. An empty
                            ' string column stays "" and keeps its value.
                            If v Is Nothing AndAlso (pm.DefaultValue <> "") Then
                                ' A default starting with "select " is run as a cached query after
                                ' placeholder replacement. Any other default is converted by the
                                ' destination's data type, and only its typed value is kept.
                                If pm.DefaultValue.StartsWith("select ", StringComparison.InvariantCultureIgnoreCase) Then
                                    Dim sql As String
                                    sql = ReplaceSQL(pm.DefaultValue, False, colldata, False)
                                    If m_ValueCache.ContainsKey(sql) Then
                                        v = m_ValueCache(sql)
                                        If v Is Me Then
                                            v = Nothing
                                        End If
                                    Else
                                        v = GetValueSQL(sql)
                                        If v Is Nothing Then
                                            m_ValueCache(sql) = Me
                                        Else
                                            m_ValueCache(sql) = v
                                        End If
                                    End If
                                Else
                                    Dim st As String = ReplaceSQL(pm.DefaultValue, False, colldata, False)
                                    ValidateSQL(st, boi.PropertyInfos(pm.DestinationName).m_DataType, v)
                                End If
                            End If
                        End If
                        If Not m_bDummy Then
                            bi1.Properties(pm.DestinationName).Value = v
                        Else
                            Console.WriteLine("       Prop[" & pm.DestinationName & "].Value=" & CStr(v))
                        End If
                    Next

                    If Not m_bDummy Then
                        ' The save is only queued on dbs; it reaches the database when Import
                        ' executes the script.
                        bi1.SaveAndCloseToDBScript(dbs, False)
                        m_count += 1
                    End If
                End If

            Catch ex As Exception
                LogDataline(lineno, "Error: " & ex.Message)
                Throw
            End Try
        End Sub


        ''' <summary>
        ''' Returns the first column of the first row of a query on the open OLE DB connection. It
        ''' returns Nothing when there are no columns, no rows or the value is DBNull, and it always
        ''' closes the reader.
        ''' </summary>
        Private Function GetOLEDBValue(ByVal stm As String) As Object
            Dim c As OleDb.OleDbCommand
            c = m_oledbc.CreateCommand
            c.CommandText = stm
            c.CommandType = CommandType.Text
            Dim r As OleDb.OleDbDataReader = c.ExecuteReader()
            Try
                If r.FieldCount = 0 Then Return Nothing
                If r.Read Then
                    Dim v As Object = r.GetValue(0)
                    If Not v Is System.DBNull.Value Then Return v
                End If
                Return Nothing
            Finally
                r.Close()
            End Try
        End Function

        ''' <summary>
        ''' Runs the complete import inside the interactive context, then shows how many items were
        ''' queued. Any failure reaches the caller as a SolutionImportException with only the
        ''' message text.
        ''' </summary>
        <CallableAction(CallableActionMode.None)>
        Public Overridable Sub Import()

            m_ConfigXML = CStr(Properties("XMLConfiguration_ConfigXML").Value())
            Dim configXml As String = m_ConfigXML
            ' When Runtime_DoNotCreateObjects is set, rows are processed and printed but no items
            ' are created.
            m_bDummy = CBool(Properties("Runtime_DoNotCreateObjects").Value())
            Dim xmlDoc As New XmlDocument()

            m_stop = False
            ExecuteAsInteractive(Of IInteractive)(Sub(interactive As IInteractive)
                                                      Try
                                                          xmlDoc.LoadXml(configXml)

                                                          Try
                                                              ParseConfig(xmlDoc, False)
                                                          Catch ex As Exception
                                                              Throw New BW2Global.BW2Exception("Unable to parse Mapping Configuration", ex)
                                                          End Try
                                                          ' The connection is opened only after the
                                                          ' configuration has parsed, and it is closed in the
                                                          ' outer Finally block even when the import fails.
                                                          m_oledbc = New OleDbConnection(m_OLEDBConnectString)
                                                          m_oledbc.Open()

                                                          m_Keys = New Hashtable()
                                                          Try
                                                              Me.Application.StatusProgressVisible = True
                                                              Me.Application.StatusProgressText = Me.GetCaptionByKey("Importing")

                                                              Dim i As Integer
                                                              Dim maxRow As Integer = 0


                                                              ' Derives a row count for progress from the select
                                                              ' text by cutting everything before the first "
                                                              ' from". For example, SELECT a, b FROM t WHERE x=1
                                                              ' becomes SELECT COUNT(*) FROM t WHERE x=1. Without
                                                              ' " from", maxRow stays 0 and fractional progress is
                                                              ' skipped.
                                                              If True Then
                                                                  Dim countStm As String = m_OLEDBSQLSelect
                                                                  Dim inx As Integer = countStm.IndexOf(" from", StringComparison.InvariantCultureIgnoreCase)
                                                                  If inx >= 0 Then
                                                                      countStm = Strings.Right(countStm, countStm.Length - inx)
                                                                      maxRow = CInt(GetOLEDBValue("SELECT COUNT(*)" & countStm))
                                                                  End If
                                                              End If

                                                              Dim c As OleDb.OleDbCommand
                                                              c = m_oledbc.CreateCommand
                                                              c.CommandText = m_OLEDBSQLSelect
                                                              c.CommandType = CommandType.Text
                                                              Dim r As OleDb.OleDbDataReader = c.ExecuteReader()
                                                              ' A result without columns ends the import before
                                                              ' any item is created; the Finally blocks still
                                                              ' close the connection.
                                                              If r.FieldCount = 0 Then Exit Sub
                                                              ' These names must be in place before
                                                              ' ProcessDataLine runs, because it indexes them by
                                                              ' column position and looks up mapper source columns
                                                              ' in them.
                                                              ReDim m_FileColumns(r.FieldCount - 1)

                                                              For i = 0 To r.FieldCount - 1
                                                                  m_FileColumns(i) = r.GetName(i)
                                                                  m_FileColumnMap(m_FileColumns(i).ToLower(System.Globalization.CultureInfo.InvariantCulture)) = i
                                                              Next


                                                              Dim boi As BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(m_BusinessObjectGuid)
                                                              For i = 0 To boi.PropertyInfos.Count - 1
                                                                  If boi.PropertyInfos(i).m_RequiresValue Then
                                                                      If Not m_propMap.ContainsKey(boi.PropertyInfos(i).m_Name.ToLower(System.Globalization.CultureInfo.InvariantCulture)) Then
                                                                          If m_useDirectMatches AndAlso m_FileColumnMap.ContainsKey(boi.PropertyInfos(i).m_Name.ToLower(System.Globalization.CultureInfo.InvariantCulture)) Then
                                                                              ' OK
                                                                          Else
                                                                          End If

                                                                      End If
                                                                  End If
                                                              Next

                                                              ' Loads existing local keys for key matching.
                                                              ' Item_BOID and Item_Guid are available as
                                                              ' placeholders, and the first column of each result
                                                              ' row becomes a key.
                                                              If m_LocalKeysSelect <> "" Then
                                                                  Dim dummy As Hashtable = Specialized.CollectionsUtil.CreateCaseInsensitiveHashtable()

                                                                  dummy.Add("Item_BOID", CStr(boi.ID))
                                                                  dummy.Add("Item_Guid", boi.GUID)

                                                                  Dim t1 As Table = Me.GetTable(ReplaceSQL(m_LocalKeysSelect, True, dummy, True))
                                                                  For i = 0 To t1.RowCount - 1
                                                                      m_Keys(CStr(t1.GetValue(i, 0))) = True
                                                                  Next
                                                              End If

                                                              ' All queued saves go into one transaction that is
                                                              ' committed when the script executes.
                                                              Dim dbs As New DBScript(Me, True)
                                                              dbs.AddBeginTransaction()
                                                              dbs.AddCommitAllTransactionsOnExecute()

                                                              If m_ExecuteOnServer Then
                                                                  dbs.ExecuteOnServer = True
                                                                  dbs.BlockSize = 10000 ' Much larger Block Size -> to be used for Inserts !, Every Insert statement will "borrow" a block from the Server 
                                                              End If

                                                              Dim c2 As Integer = 0
                                                              m_count = 0
                                                              Try

                                                              ' DBNull values become Nothing, so the conversion
                                                              ' code sees Nothing for nulls, and Nothing & ""
                                                              ' gives "".
                                                              Do While r.Read()
                                                                  Dim values() As Object
                                                                  ReDim values(r.FieldCount - 1)
                                                                  r.GetValues(values)
                                                                  Dim i2 As Integer
                                                                  For i2 = 0 To values.GetUpperBound(0)
                                                                      If values(i2) Is System.DBNull.Value Then values(i2) = Nothing
                                                                  Next
                                                                  Me.ProcessDataLine(c2, values, dbs)

                                                                  c2 += 1
                                                                  ' Text progress is updated every 100 rows;
                                                                  ' fractional progress is updated every 10 rows, but
                                                                  ' only when the count query returned a total.
                                                                  If c2 Mod 100 = 0 Then
                                                                      Me.SetProgress(CStr(c2) & " / " & CStr(maxRow))
                                                                  End If
                                                                  If maxRow <> 0 AndAlso c2 Mod 10 = 0 Then
                                                                      Me.SetProgress(CDbl(c2) / CDbl(maxRow))
                                                                  End If
                                                                  ' Pumps pending UI events so that a Stop click can
                                                                  ' set m_stop between rows.
                                                                  Me.Application.DoEvents(False)
                                                                  If m_stop Then Exit Do

                                                                  ' Batch commit: once the count of queued items
                                                                  ' reaches a multiple of CommitEvery, the script is
                                                                  ' executed and replaced by a fresh one with the same
                                                                  ' transaction and server settings. With CommitEvery
                                                                  ' 100 and 250 saved items, commits happen after 100
                                                                  ' and 200, and the last 50 are committed after the
                                                                  ' loop.
                                                                  If m_CommitEveryNItems <> 0 Then
                                                                      If m_count > 0 AndAlso m_count Mod m_CommitEveryNItems = 0 Then
                                                                          dbs.Execute()
                                                                          dbs.Dispose()
                                                                          dbs = Portal.CreateDBScript()
                                                                          dbs.AddBeginTransaction()
                                                                          dbs.AddCommitAllTransactionsOnExecute()
                                                                          If m_ExecuteOnServer Then
                                                                              dbs.ExecuteOnServer = True
                                                                              dbs.BlockSize = 10000
                                                                          End If
                                                                      End If
                                                                  End If

                                                              Loop
                                                              Try
                                                                  r.Close()
                                                              Catch
                                                              End Try

                                                              ' Final commit of whatever the last script holds,
                                                              ' skipped when no item was queued during the whole
                                                              ' run.
                                                              If m_count > 0 Then
                                                                  dbs.Execute()
                                                              End If
                                                              Finally
                                                              dbs.Dispose()
                                                              End Try
                                                          Finally
                                                              Try
                                                                  m_oledbc.Close()
                                                              Catch
                                                              End Try
                                                              Me.Application.StatusProgressVisible = False
                                                          End Try

                                                      Catch ex As Exception
                                                          Throw New BusinessObjects.SolutionImportException(ex.Message)
                                                      End Try
                                                  End Sub, Nothing)
            ' Shown after the interactive run, with the number of queued items as the Count
            ' placeholder; it is 0 in a dry run.
            Dim h As New Hashtable()
            h("Count") = CStr(m_count)
            Me.ShowInformation(Of IInteractive)("CreatedItemsMsg", "Import", False, h)

        End Sub


        ''' <summary>
        ''' Places the CheckSyntax menu entry at position 0 of the host toolbar.
        ''' </summary>
        Protected Overrides Sub OnFillToolBar()
            Me.Host.ToolBar.Add(Me.Menus("CheckSyntax"), True, 0)
        End Sub

        ''' <summary>
        ''' Registers the CheckSyntax menu and the dry-run property. When a configuration property
        ''' exists, it also loads the target business object GUID and the configuration text.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            Me.Menus.Add("CheckSyntax", "CheckSyntax", "spellcheck", "")
            Me.Properties.Add("Runtime_DoNotCreateObjects", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Nothing, 0)
            If Me.Properties.Exists("XMLConfiguration_ConfigXML") Then
                m_BusinessObjectGuid = CStr(Me.Properties("XMLConfiguration_BusinessObject_Guid").Value)
                m_ConfigXML = CStr(Me.Properties("XMLConfiguration_ConfigXML").Value)
            End If
        End Sub

        ''' <summary>
        ''' Sets the target object and configuration directly. CheckSyntax and Import re-read the
        ''' configuration from the XMLConfiguration_ConfigXML property, so only the GUID set here
        ''' survives those calls.
        ''' </summary>
        Public Sub SetConfiguration(ByVal BusinessObjectGuid As String, ByVal ConfigXML As String)
            m_BusinessObjectGuid = BusinessObjectGuid
            m_ConfigXML = ConfigXML
        End Sub

        Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As MouseButtons)
            If Key = "CheckSyntax" Then
                Me.CheckSyntax()
            End If
        End Sub


        ''' <summary>
        ''' A click on the control named Stop requests cancellation; Import notices it after the
        ''' current row, because DoEvents delivers the click.
        ''' </summary>
        Protected Overrides Sub OnControlEvent(sender As Forms.Control, e As ControlEventArg)
            If sender.Name = "Stop" AndAlso e.Name = "Click" Then
                m_stop = True
            End If
        End Sub

    End Class

End Namespace
