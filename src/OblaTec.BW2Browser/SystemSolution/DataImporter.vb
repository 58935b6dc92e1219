' Imports a semicolon-delimited text file into new business items of one configured business
' object type, driven by an XML mapping configuration. ParseConfig turns the XML into lookup
' tables for column-to-property mappings and filter queries. Import then asks for a file, reads
' the header to learn column positions, and checks required properties. It splits each later line
' with GetFields and passes it to ProcessDataLine, which converts values, applies filters,
' transforms and defaults, and hands each item to one shared DBScript that is executed in a single
' transaction after the last line. The object GUID and XML must be set, either from properties in
' OnCreate or through SetConfiguration, before CheckSyntax or Import runs.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Global
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports Nortavex

Namespace SystemSolution
Public Class DataImporter
    Inherits BusinessItem
    ''' <summary>
    ''' One mapping rule: the file column SourceName feeds the property DestinationName, and
    ''' TransformSQL or DefaultValue can supply the value instead. An empty SourceName marks a
    ''' property filled only from its transform or default, and ProcessDataLine applies such mappers
    ''' on every line.
    ''' </summary>
    Private Class PropertyMapper
        Public SourceName As String
        Public DestinationName As String
        Public DefaultValue As String
        Public TransformSQL As String
    End Class
    ''' <summary>
    ''' Key into Portal.ConfigurationInfo.BusinessObjectInfos for the type being imported; read by
    ''' ParseConfig, Import and ProcessDataLine.
    ''' </summary>
    Private m_BusinessObjectGuid As String = ""
    Private m_ConfigXML As String = ""
    ''' <summary>
    ''' Counts the items handed to the script during the current Import and is shown in the closing
    ''' message; in a dry run it stays 0.
    ''' </summary>
    Private m_count As Integer = 0
    ''' <summary>
    ''' Lower-cased header name to zero-based column index, filled by Import; ProcessDataLine uses
    ''' it to find the typed value of a mapper's source column, and a repeated header name keeps the
    ''' later index.
    ''' </summary>
    Private m_FileColumnMap As New Hashtable
    ''' <summary>
    ''' Header names in file order, indexed in parallel with each data line's fields, so every data
    ''' line must be split to exactly this length.
    ''' </summary>
    Private m_FileColumns As String()
    ''' <summary>
    ''' Lower-cased destination property name to PropertyMapper; Hashtable.Add makes ParseConfig
    ''' fail on a repeated destination, and direct matches are added here while lines are processed.
    ''' </summary>
    Private m_propMap As New Hashtable
    ''' <summary>
    ''' Lower-cased source column to lower-cased destination name; a later mapping with the same
    ''' source overwrites an earlier one, and a missing key reads as Nothing, which ProcessDataLine
    ''' checks.
    ''' </summary>
    Private m_ColumnPropMap As New Specialized.StringDictionary
    ''' <summary>
    ''' SQL texts from FilterSQLs; a data line is skipped when any of them yields a value.
    ''' </summary>
    Private m_filter As New ArrayList
    ''' <summary>
    ''' When on, a header column whose name equals a property name is imported even without an
    ''' explicit mapping.
    ''' </summary>
    Private m_useDirectMatches As Boolean = False
    ''' <summary>
    ''' Dry-run flag read from Runtime_DoNotCreateObjects at the start of Import; when set, values
    ''' are printed to the console and no items are created.
    ''' </summary>
    Private m_bDummy As Boolean
    ''' <summary>
    ''' Maps fully substituted SQL text to its result for the lifetime of the instance, since Clear
    ''' does not reset it. A query that returned Nothing is stored as Me, so later lines with the
    ''' same text skip the database too.
    ''' </summary>
    Private m_ValueCache As New Hashtable

    ''' <summary>
    ''' Returns the InnerText of the first node matching the XPath name, or defaultval when either
    ''' the node or that child is missing, so absent optional elements read as the default.
    ''' </summary>
    Private Function GetXmlValue(node As Xml.XmlNode, name As String, defaultval As String) As String
        If (node Is Nothing) Then
            Return defaultval
        End If
        node = node.SelectSingleNode(name)
        If (node Is Nothing) Then
            Return defaultval
        End If
        Return node.InnerText
    End Function

    ''' <summary>
    ''' Returns Nothing when the dialog is cancelled, and Import then stops without reading
    ''' anything.
    ''' </summary>
    Private Function GetFilePath() As String
        Dim ofd As New OpenFileDialog()
        ofd.AddExtension = True
        ofd.CheckFileExists = True
        ofd.CheckPathExists = True
        ofd.DereferenceLinks = True
        ofd.Filter = "CSV Files(*.csv;*.txt)|*.csv;*.txt|All files (*.*)|*.*"
        Dim result As DialogResult = ofd.ShowDialog()
        If (result = DialogResult.OK) Then
            Return ofd.FileName
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Empties the mapping tables so a second parse does not hit duplicate keys in m_propMap.Add;
    ''' m_ValueCache and m_useDirectMatches are not touched here.
    ''' </summary>
    Private Sub Clear()
        m_propMap.Clear()
        m_filter.Clear()
        m_FileColumnMap.Clear()
        m_ColumnPropMap.Clear()
    End Sub
    ''' <summary>
    ''' Acts only when the root element is Import; any other root leaves the tables empty with no
    ''' error. PropertyMappings and FilterSQLs must both exist, because ChildNodes is read from
    ''' SelectSingleNode's result directly, and callers wrap any failure as a mapping configuration
    ''' error.
    ''' </summary>
    Private Sub ParseConfig(xmlDoc As Xml.XmlDocument, informationMsgBox As Boolean)
        Clear()

        Dim xmlList As Xml.XmlNodeList
        Dim xmlNode As Xml.XmlNode
        Dim XmlValue As String
        Dim pMap As PropertyMapper

        If (xmlDoc.DocumentElement.Name = "Import") Then

            m_useDirectMatches = False
            ' Accepts on, yes, 1, -1 or true in any case; any other text, or a missing element,
            ' leaves direct matching off.
            XmlValue = GetXmlValue(xmlDoc.DocumentElement, "UseDirectMatches", "off").ToLower(System.Globalization.CultureInfo.InvariantCulture)
            If (XmlValue = "on" OrElse XmlValue = "yes" OrElse XmlValue = "1" OrElse XmlValue = "-1" OrElse XmlValue = "true") Then
                m_useDirectMatches = True
            End If

            xmlList = xmlDoc.DocumentElement.SelectSingleNode("PropertyMappings").ChildNodes
            For Each xmlNode In xmlList
                ' Comment nodes are skipped so they do not become empty mappings.
                If (TypeOf (xmlNode) Is Xml.XmlComment) Then
                    'nothing
                Else
                    pMap = New PropertyMapper
                    pMap.DestinationName = GetXmlValue(xmlNode, "Destination", "")
                    pMap.SourceName = GetXmlValue(xmlNode, "Source", "")
                    pMap.DefaultValue = GetXmlValue(xmlNode, "Default", "")
                    pMap.TransformSQL = GetXmlValue(xmlNode, "TransformSQL", "")
                    ' Keys are lower-cased here, and ProcessDataLine and the required checks look
                    ' them up in lower case too.
                    m_propMap.Add(pMap.DestinationName.ToLower(System.Globalization.CultureInfo.InvariantCulture), pMap)
                    m_ColumnPropMap(pMap.SourceName.ToLower(System.Globalization.CultureInfo.InvariantCulture)) = pMap.DestinationName.ToLower(System.Globalization.CultureInfo.InvariantCulture)
                End If
            Next

            xmlList = xmlDoc.DocumentElement.SelectSingleNode("FilterSQLs").ChildNodes
            For Each xmlNode In xmlList
                If (TypeOf (xmlNode) Is Xml.XmlComment) Then
                    'nothing
                Else
                    ' The inner text of each child becomes one filter statement.
                    m_filter.Add(xmlNode.InnerText)
                End If
            Next

            Dim boi As BusinessObjectInfo
            Dim i As Integer
            Dim msg As String = ""
            Dim warning As String = ""
            Dim severity As MessageBoxStyle = MessageBoxStyle.Information
            ' Every property marked m_RequiresValue without an explicit mapping adds one warning
            ' line; direct matches cannot count here because no file has been read, so Import
            ' repeats this check against the header.
            boi = Portal.ConfigurationInfo.BusinessObjectInfos(m_BusinessObjectGuid)
            'check required
            For i = 0 To boi.PropertyInfos.Count - 1
                If (boi.PropertyInfos(i).m_RequiresValue AndAlso Not m_propMap.ContainsKey(boi.PropertyInfos(i).m_Name.ToLower(System.Globalization.CultureInfo.InvariantCulture))) Then
                    warning &= "Warning: " & boi.PropertyInfos(i).m_Name & " is required." & vbCrLf
                    ' Nothing in this method sets Critical, so the first warning raises severity
                    ' to Exclamation.
                    If Not severity = MessageBoxStyle.Critical Then
                        severity = MessageBoxStyle.Exclamation
                    End If
                End If
            Next

            ' Warnings are only shown in the dialog; in the non-dialog branch msg is still empty,
            ' so Import depends on its own required-field check.
            If (informationMsgBox) Then
                msg = warning & msg

                If (msg = "") Then
                    msg = "Configuration OK"
                End If
                Dim dlgInteractive As IInteractive = ContainerFactory.GetItem(Of IInteractive)(Nothing)
                dlgInteractive.Init(Me)
                dlgInteractive.ShowInformation(New ShowInformationInfo With {.Message = msg, .Title = "Configuration Check", .IsExclamation = CBool(severity)})
            Else
                If (Not msg = "") Then
                    Throw New BW2Exception(msg)
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Parses the stored XML with the dialog enabled; load and parse failures both reach the caller
    ''' as a SolutionImportException carrying only the outer message.
    ''' </summary>
    <CallableAction(CallableActionMode.None)> _
    Public Sub CheckSyntax()
        ' Copied to a local that the lambda captures.
        Dim s As String = m_ConfigXML
        Dim txt As Xml.XmlDocument = New Xml.XmlDocument()

        ExecuteAsInteractive(Of IInteractive)(Sub(i)
                                                  Try
                                                      txt.LoadXml(s)
                                                      Try
                                                          ParseConfig(txt, True)
                                                      Catch ex As Exception
                                                          Throw New BW2Exception("Unable to parse Mapping Configuration", ex)
                                                      End Try
                                                  Catch ex As Exception
                                                      Throw New SolutionImportException(ex.Message)
                                                  End Try
                                              End Sub, Nothing)

    End Sub
    ''' <summary>
    ''' Writes to the console, not to the user interface; the number is written without padding or
    ''' leading zeros.
    ''' </summary>
    Private Sub LogDataline(lineno As Integer, msg As String)
        Console.WriteLine(Format(lineno, "###0") & " " & msg)
    End Sub
    ''' <summary>
    ''' Splits one line on any character in delimiters, with quoting. num = -2 returns the fields
    ''' found, -1 also drops trailing empty fields, and a positive count pads with "" or truncates.
    ''' Trace of 1;"a""b";  c  with num 4: "1", then a"b, then "c" trimmed, then one padding ""
    ''' gives four fields.
    ''' </summary>
    Private Function GetFields(line As String, Optional num As Integer = -2, Optional delimiters As String = ";") As String()
        Dim ret As String()
        Dim i As Integer
        Dim InText As Boolean = False
        Dim Inquotes As Boolean = False
        Dim Doublequote As Boolean = False
        Dim field As String = ""

        ' A line of n characters yields at most n fields, since each stored field either consumes
        ' a delimiter or is a non-empty final field.
        ReDim ret(line.Length - 1)
        Dim retnum As Integer = 0

        For i = 0 To line.Length - 1
            Select Case line(i)
                ' Outside quotes a CR or LF ends the line and the rest is ignored; inside quotes
                ' it is kept as data.
                Case vbCr, vbLf
                    If Inquotes Then
                        field &= line(i)
                    Else
                        Exit For
                    End If
                Case """"
                    If Inquotes Then
                        ' Inside quotes a doubled quote adds one quote: the first is appended and
                        ' sets Doublequote, and the second is swallowed here.
                        If Doublequote Then
                            Doublequote = False
                        ElseIf i < line.Length - 1 Then
                            If line.Chars(i + 1) = """" Then
                                field &= line(i)
                                Doublequote = True
                            Else
                                Inquotes = False
                            End If
                        Else
                            Inquotes = False
                        End If
                    Else
                        ' A quote opens quoting only as the field's first character; InText then
                        ' keeps the field's whitespace from being trimmed, and a quote after other
                        ' characters is kept as text.
                        If field = "" Then
                            Inquotes = True
                            InText = True
                        Else
                            field &= line(i)
                            Doublequote = True
                        End If
                    End If
                Case Else
                    ' Any delimiter character separates fields unless it is inside quotes.
                    If delimiters.IndexOf(line(i)) >= 0 Then
                        Doublequote = False
                        If Inquotes Then
                            field &= line(i)
                        Else
                            ' Unquoted fields are trimmed; quoted ones keep their spaces.
                            If Not InText Then
                                field = field.Trim
                            End If
                            ret(retnum) = field
                            retnum += 1
                            field = ""
                            InText = False
                        End If
                    Else
                        Doublequote = False
                        field &= line(i)
                    End If

            End Select
        Next
        If Not InText Then
            field = field.Trim
        End If
        ' The last field is stored only when non-empty, so a;b; gives two fields until padding
        ' adds the third.
        If Not field = "" Then
            ret(retnum) = field
            retnum += 1
            field = ""
            InText = False
        End If

        If num = -2 Then
            num = retnum
        ElseIf num = -1 Then
            ' -1 means trim empties at end
            num = retnum
            While num > 0 AndAlso ret(num - 1) = ""
                num -= 1
            End While
        End If
        ' A positive num smaller than the count found drops the extra fields.
        ReDim Preserve ret(num - 1)
        'request for more than files in line, fill up 
        If (num > retnum) Then
            For i = retnum To num - 1
                ret(i) = ""
            Next
        End If

        Return ret
    End Function
    ''' <summary>
    ''' Converts cell text for a property type, returning the SQL literal and putting the typed
    ''' value in obj. An empty cell gives NULL for decimal, integer, ID, GUID and boolean; strings
    ''' keep "" and quote-double, so it's becomes 'it''s'.
    ''' </summary>
    Private Function ValidateSQL(s As String, DataType As BusinessProperty.BusinessPropertyDataTypeEnum, ByRef obj As Object) As String
        Select Case DataType
            Case BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal
                If s = "" Then
                    obj = Nothing
                    Return "NULL"
                Else
                    ' CDec and CLng parse with the current culture and throw their own cast error
                    ' on bad text, not the exception at the end.
                    obj = CDec(s)
                    Return CDec(obj).ToString(System.Globalization.CultureInfo.InvariantCulture)
                End If

            Case BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, BusinessProperty.BusinessPropertyDataTypeEnum.tID
                If s = "" Then
                    obj = Nothing
                    Return "NULL"
                Else
                    obj = CLng(s)
                    Return obj
                End If

            Case BusinessProperty.BusinessPropertyDataTypeEnum.tString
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

            ' Only 1, 0, true and false in any case are accepted; other text falls through to the
            ' exception.
            Case BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean
                If s = "" Then
                    obj = Nothing
                    Return "NULL"
                ElseIf s = "1" Then
                    obj = True
                    Return s
                ElseIf s = "0" Then
                    obj = False
                    Return s
                ElseIf s.ToLower(System.Globalization.CultureInfo.InvariantCulture) = "true" Then
                    obj = True
                    Return "1"
                ElseIf s.ToLower(System.Globalization.CultureInfo.InvariantCulture) = "false" Then
                    obj = False
                    Return "0"
                End If

            ' Text that IsDate rejects, an empty cell included, and any unlisted data type reach
            ' the exception below.
            Case BusinessProperty.BusinessPropertyDataTypeEnum.tDate
                If (IsDate(s)) Then
                    Dim d As Date = CDate(s)
                    obj = d
                    ' A date whose Ticks is 0, the Date default value, is stored as NULL; any
                    ' other date becomes an ODBC timestamp escape literal.
                    If Not d.Ticks = 0 Then
                        Return "{ ts '" & Format(CDate(s), "yyyy-MM-dd HH:mm:ss") & "' } "
                    Else
                        obj = Nothing
                        Return "NULL"
                    End If
                End If
        End Select

        Throw New BW2Exception("cant convert: '" & s & "' to " & DataType.ToString)
    End Function
    ''' <summary>
    ''' Runs all statements in one DBScript, each as a select-first query named query_ plus its
    ''' index, and returns the first values in the same order; an empty array throws.
    ''' </summary>
    Private Function GetValuesSQL(Statements() As String) As Object()
        If (Statements.Length = 0) Then
            Throw New Exception("no statements available !")
        End If

        Dim dbs As DBScript = Portal.CreateDBScript()
        dbs.AutomaticCacheUpdate = False
        Dim i As Integer
        For i = 0 To Statements.GetUpperBound(0)
            dbs.AddSelectFirstOf("query_" & i, ReplaceSQL(Statements(i), False, Nothing, False))
        Next

        Dim rs As ResultSet = dbs.Execute()
        Dim obj(Statements.GetUpperBound(0)) As Object
        For i = 0 To obj.GetUpperBound(0)
            obj(i) = rs.GetValue("query_" & i)
        Next

        Return obj
    End Function

    ''' <summary>
    ''' Single-statement form of GetValuesSQL, used for default values that are queries.
    ''' </summary>
    Private Function GetValueSQL(Statement As String) As Object
        Dim dbs As DBScript = Portal.CreateDBScript()
        dbs.AutomaticCacheUpdate = False
        dbs.AddSelectFirstOf("query", ReplaceSQL(Statement, False, Nothing, False))
        Dim rs As ResultSet = dbs.Execute()
        Return rs.GetValue("query")
    End Function

    ''' <summary>
    ''' Imports one data line. PropMap collects placeholders for ReplaceSQL: Item_BOID, Item_Guid,
    ''' one Source entry per mapped column holding its SQL literal, and Destination.Item_BOID per
    ''' property. Any exception is logged with the line number and rethrown, which ends the whole
    ''' Import.
    ''' </summary>
    Private Sub ProcessDataLine(lineno As Integer, data() As String, dbs As DBScript)
        Try
            Dim BoInfo As BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(m_BusinessObjectGuid)
            ' Case-insensitive keys, so placeholder lookups in the configured SQL ignore case.
            Dim PropMap As System.Collections.IDictionary = New Generic.Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
            ' Holds the typed value of each column, filled through ValidateSQL's ByRef argument.
            Dim obj(data.GetUpperBound(0)) As Object

            Dim ColumnData As ArrayList = New ArrayList()
            Dim i As Integer
            Dim s As String
            Dim prop As String

            PropMap.Add("Item_BOID", CStr(BoInfo.ID))
            PropMap.Add("Item_Guid", BoInfo.GUID)

            'do field selection
            For i = 0 To data.GetUpperBound(0)
                s = data(i)

                Dim mppr As PropertyMapper
                prop = m_ColumnPropMap(m_FileColumns(i).ToLower(System.Globalization.CultureInfo.InvariantCulture))
                If (Not prop Is Nothing AndAlso m_propMap.ContainsKey(prop)) Then
                    mppr = m_propMap(prop)
                    If (BoInfo.PropertyInfos.KeyExists(mppr.DestinationName)) Then
                        ' With a transform the cell is not type-checked; it is quoted as a string
                        ' literal for use inside the transform SQL, and obj(i) stays Nothing.
                        If (mppr.TransformSQL = "") Then
                            s = ValidateSQL(s, BoInfo.PropertyInfos(mppr.DestinationName).m_DataType, obj(i))
                        Else
                            s = "'" & Replace(s, "'", "''") & "'"
                        End If
                        ColumnData.Add(mppr)
                    Else
                        ' A destination that is not a property of the type drops the column, and
                        ' it is logged like an unmapped column.
                        s = Nothing
                    End If

                ElseIf (m_useDirectMatches) AndAlso (BoInfo.PropertyInfos.KeyExists(m_FileColumns(i))) Then
                    mppr = New PropertyMapper
                    mppr.SourceName = m_FileColumns(i)
                    mppr.DestinationName = m_FileColumns(i)
                    mppr.TransformSQL = ""
                    mppr.DefaultValue = ""
                    m_propMap(m_FileColumns(i).ToLower(System.Globalization.CultureInfo.InvariantCulture)) = mppr
                    s = ValidateSQL(s, BoInfo.PropertyInfos(m_FileColumns(i)).m_DataType, obj(i))
                    ColumnData.Add(mppr)
                Else
                    s = Nothing
                End If

                If (s IsNot Nothing) Then
                    ' Dictionary.Add throws when two header columns have the same name ignoring
                    ' case.
                    PropMap.Add("Source." & m_FileColumns(i), s)
                Else
                    ' Unmapped columns are reported once, on the first data line.
                    If (lineno = 1) Then
                        LogDataline(lineno, "Unable to map " & m_FileColumns(i))
                    End If
                End If
            Next

            ' Mappers without a source column are applied on every line, after the column mappers.
            For Each de As DictionaryEntry In m_propMap
                Dim m As PropertyMapper = CType(de.Value, PropertyMapper)
                If (m.SourceName = "") Then
                    ColumnData.Add(de.Value)
                End If
            Next

            ' A line with nothing to set creates no item.
            If (ColumnData.Count > 0) Then
                ' Each filter gets this line's placeholders, and all run in one batch; the line is
                ' skipped as soon as any filter returns a non-null value.
                If (m_filter.Count > 0) Then
                    Dim filterS(m_filter.Count - 1) As String
                    For i = 0 To m_filter.Count - 1
                        s = m_filter(i)
                        filterS(i) = ReplaceSQL(s, False, PropMap, False)
                    Next

                    Dim filterO() As Object = GetValuesSQL(filterS)
                    If (filterO IsNot Nothing OrElse filterO.Length > 0) Then
                        For i = 0 To filterO.Length - 1
                            If (filterO(i) IsNot Nothing) Then
                                Return
                            End If
                        Next
                    End If

                End If

                Dim BO As BusinessItem
                ' In a dry run BO stays Nothing and only the console branches below use values.
                If (Not m_bDummy) Then
                    BO = CreateItem(BoInfo.GUID, False)
                End If
                For Each Map As PropertyMapper In ColumnData

                    Dim val As Object = Nothing

                    If (Not Map.SourceName = "") Then
                        ' Looks up the typed value through the source column's header index.
                        val = obj(CInt(m_FileColumnMap(Map.SourceName.ToLower(System.Globalization.CultureInfo.InvariantCulture))))
                    End If

                    ' Destination.Item_BOID gives transforms and defaults the ID of the type a
                    ' browse property points to, and is empty when there is no browse target. A
                    ' group GUID resolves to its member only when it has exactly one; otherwise,
                    ' and when no info is found, Portal.GetItemIDbyGUID is used.
                    If (BoInfo.PropertyInfos(Map.DestinationName).m_BrowseGUID = "") Then
                        PropMap("Destination.Item_BOID") = ""
                    Else
                        Dim boiguid As String = BoInfo.PropertyInfos(Map.DestinationName).m_BrowseGUID
                        Dim boi As BusinessObjectInfo = Nothing
                        If (Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(boiguid)) Then
                            Dim membersGuid As String() = Split(Portal.ConfigurationInfo.BusinessObjectGroupInfos(boiguid).MembersGUID, ",")
                            If (membersGuid.Length = 1 AndAlso Not membersGuid(0) = "") Then
                                boi = Portal.ConfigurationInfo.BusinessObjectInfos(membersGuid(0))
                            End If
                        Else
                            boi = Portal.ConfigurationInfo.BusinessObjectInfos(boiguid)
                        End If
                        If (Not boi Is Nothing) Then
                            PropMap("Destination.Item_BOID") = CStr(boi.ID)
                        Else
                            PropMap("Destination.Item_BOID") = CStr(Portal.GetItemIDbyGUID(boiguid))
                        End If
                    End If

                    ' A transform always replaces the cell value; a default applies only when val
                    ' is Nothing, so an empty string cell, which stays "", gets no default.
                    If (Not Map.TransformSQL = "") Then
                        s = ReplaceSQL(Map.TransformSQL, False, PropMap, False)
                        ' Repeated lines share results: if 1000 lines substitute to only 3
                        ' distinct transform texts, only 3 lookups go to the database.
                        If (m_ValueCache.ContainsKey(s)) Then
                            val = m_ValueCache(s)
                            If (val Is Me) Then
                                val = Nothing
                            End If
                        Else
                            val = GetSQLValue(s)
                            If (val Is Nothing) Then
                                m_ValueCache(s) = Me
                            Else
                                m_ValueCache(s) = val
                            End If
                        End If
                    ElseIf (val Is Nothing AndAlso Not Map.DefaultValue = "") Then
                        ' A default beginning with select in any case runs as a query; any other
                        ' default is substituted and parsed by ValidateSQL into val for the
                        ' destination type, and its SQL literal is discarded.
                        If (Map.DefaultValue.StartsWith("select ", StringComparison.InvariantCultureIgnoreCase)) Then
                            s = ReplaceSQL(Map.DefaultValue, False, PropMap, False)
                            If (m_ValueCache.ContainsKey(s)) Then
                                val = m_ValueCache(s)
                                If (val Is Me) Then
                                    val = Nothing
                                End If
                            Else
                                val = GetValueSQL(s)
                                If (val Is Nothing) Then
                                    m_ValueCache(s) = Me
                                Else
                                    m_ValueCache(s) = val
                                End If
                            End If
                        Else
                            s = ReplaceSQL(Map.DefaultValue, False, PropMap, False)
                            ValidateSQL(s, BoInfo.PropertyInfos(Map.DestinationName).m_DataType, val)
                        End If
                    End If

                    If (Not m_bDummy) Then
                        BO.Properties(Map.DestinationName).Value = val
                    Else
                        Console.WriteLine("       Prop[" & Map.DestinationName & "].Value=" & CStr(val))
                    End If
                Next

                If (Not m_bDummy) Then
                    ' The item is only queued in the shared script; nothing is written until
                    ' Import executes it.
                    BO.SaveAndCloseToDBScript(dbs, False)
                    m_count += 1
                End If
            End If

        Catch ex As Exception
            LogDataline(lineno, "Error: " & ex.Message)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Reads the file, header first. Every error becomes a SolutionImportException with only its
    ''' message, and because the script runs only after the last line, an error on any line means no
    ''' item from the file is written.
    ''' </summary>
    <CallableAction(CallableActionMode.None)> _
    Public Overridable Sub Import()
        Dim s As String = m_ConfigXML

        ' Read before the lambda, so the flag covers the whole run.
        m_bDummy = CBool(Properties("Runtime_DoNotCreateObjects").Value)
        Dim txt As Xml.XmlDocument = New Xml.XmlDocument()

        ExecuteAsInteractive(Of IInteractive)(Sub(interactive)
                                                  Try

                                                      txt.LoadXml(s)
                                                      Try
                                                          ParseConfig(txt, False)
                                                      Catch ex As Exception
                                                          Throw New BW2Exception("Unable to parse Mapping Configuration", ex)
                                                      End Try

                                                      Dim infile As String = GetFilePath()
                                                      If infile Is Nothing Then Return

                                                      Dim fs As New FileStream(infile, FileMode.Open, FileAccess.Read)
                                                      Dim bs As New BufferedStream(fs)
                                                      Try
                                                          Application.StatusProgressVisible = True
                                                          Application.StatusProgressText = GetCaptionByKey("Importing")
                                                          ' Uses the system default encoding unless a byte
                                                          ' order mark selects another.
                                                          Dim SR As New StreamReader(bs, Encoding.Default, True)
                                                          ' The first line is the header; an empty file makes
                                                          ' it Nothing, and GetFields then fails on it.
                                                          Dim line As String = SR.ReadLine()
                                                          ' Trailing empty header names are dropped, so a;b;;
                                                          ' gives two columns.
                                                          m_FileColumns = GetFields(line, -1, ";")
                                                          Dim i As Integer
                                                          For i = 0 To m_FileColumns.GetUpperBound(0)
                                                              m_FileColumnMap(m_FileColumns(i).ToLower(System.Globalization.CultureInfo.InvariantCulture)) = i
                                                          Next

                                                          Dim boi As BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(m_BusinessObjectGuid)
                                                          'check required
                                                          For i = 0 To boi.PropertyInfos.Count - 1
                                                              If (boi.PropertyInfos(i).m_RequiresValue AndAlso Not m_propMap.ContainsKey(boi.PropertyInfos(i).m_Name.ToLower(System.Globalization.CultureInfo.InvariantCulture))) Then
                                                                  If Not (m_useDirectMatches) OrElse Not m_FileColumnMap.ContainsKey(boi.PropertyInfos(i).m_Name.ToLower(System.Globalization.CultureInfo.InvariantCulture)) Then
                                                                      Throw New BW2Exception("A required data field is missing: " & boi.PropertyInfos(i).m_Name)
                                                                  End If
                                                              End If
                                                          Next

                                                          Dim dbs As DBScript = New DBScript(Me, True)
                                                          ' The transaction begins first in the script, and
                                                          ' all queued saves are committed together when it is
                                                          ' executed.
                                                          dbs.AddBeginTransaction()
                                                          dbs.AddCommitAllTransactionsOnExecute()

                                                          Dim lineno As Integer = 1
                                                          m_count = 0
                                                          line = SR.ReadLine()
                                                          While (Not line Is Nothing)
                                                              ' Padding or truncating to the header width keeps
                                                              ' field indexes aligned with m_FileColumns.
                                                              Dim datalineFields() As String = GetFields(line, m_FileColumns.Length, ";")
                                                              ProcessDataLine(lineno, datalineFields, dbs)
                                                              lineno += 1

                                                              ' Progress follows the underlying stream position,
                                                              ' which moves in buffer-sized steps as the reader
                                                              ' reads ahead.
                                                              Application.StatusProgressPercent = 100 * SR.BaseStream.Position / SR.BaseStream.Length
                                                              line = SR.ReadLine()
                                                          End While
                                                          ' The single execution that writes every queued
                                                          ' item.
                                                          dbs.Execute()

                                                          SR.Close()
                                                      Finally
                                                          Application.StatusProgressVisible = False
                                                          bs.Close()
                                                          fs.Close()
                                                      End Try
                                                  Catch ex As Exception
                                                      Throw New SolutionImportException(ex.Message)
                                                  End Try
                                              End Sub, Nothing)

        Dim ht As New Hashtable
        ' The message placeholder Count receives the number of queued items.
        ht("Count") = CStr(m_count)
        ShowInformation(Of IInteractive)("CreatedItemsMsg", "Import", False, ht)
    End Sub

    Protected Overrides Sub OnFillToolBar()
        ' Places the CheckSyntax menu registered in OnCreate on the toolbar.
        Me.Host.ToolBar.Add(Menus("CheckSyntax"), True, 0)
    End Sub

    ''' <summary>
    ''' Registers the CheckSyntax menu and the dry-run property, and loads the object GUID and XML
    ''' from the XMLConfiguration properties when they exist; otherwise SetConfiguration must supply
    ''' them.
    ''' </summary>
    Protected Overrides Sub OnCreate()
        Menus.Add("CheckSyntax", "CheckSyntax", "spellcheck", "")
        Properties.Add("Runtime_DoNotCreateObjects", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)
        If (Properties.Exists("XMLConfiguration_ConfigXML")) Then
            m_BusinessObjectGuid = CStr(Properties("XMLConfiguration_BusinessObject_Guid").Value)
            m_ConfigXML = CStr(Properties("XMLConfiguration_ConfigXML").Value)
        End If
    End Sub

    ''' <summary>
    ''' Both actions re-parse m_ConfigXML each time, so new values take effect on the next
    ''' CheckSyntax or Import.
    ''' </summary>
    Public Sub SetConfiguration(BusinessObjectGuid As String, ConfigXML As String)
        m_BusinessObjectGuid = BusinessObjectGuid
        m_ConfigXML = ConfigXML
    End Sub

    Protected Overrides Sub OnMenuItemClick(Key As String, button As MouseButtons)
        ' Only the CheckSyntax key is handled here.
        If Key = "CheckSyntax" Then
            CheckSyntax()
        End If
    End Sub

End Class
End Namespace
