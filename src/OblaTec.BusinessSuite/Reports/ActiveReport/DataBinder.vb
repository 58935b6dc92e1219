' Prepares the SQL behind an ActiveReport, loads its result tables and turns their columns into
' named data fields. Init copies the engine's master, detail and template SQL and resolves their
' placeholders in a fixed order: restrictions, selected IDs, item ID, business item and BW2
' constants, sub-report filters, date and PDF tokens, then extra replacements. GetData then clears
' the old tables and runs all statements in one Portal.GetTables call. It places the results by
' position and adds translated columns. GetDataFields builds hashtables keyed by prefixed names
' such as "Master.Amount". Derived classes change each stage through the overridable On* hooks.
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser
Namespace Reports.ActiveReport

    'This class is used to create the SQL statement, read the data from the databases and calculate the values for data fields
    '1. Overwrite definitions with preview/runtime definitions
    '2. Replace parameters which must only be replaced runtime
    '3. Calculate the dataset
    '4. Store the data in the runtime-tables
    '5. Calculate the data fields
    Public Class DataBinder
        Implements IDisposable

        ''' <summary>
        ''' Result of GetDataFieldStructure: a data field name split into its section, bare column
        ''' name, translation source, cache format and any text before the section keyword.
        ''' </summary>
        Public Structure Field
            ''' <summary>
            ''' Section keyword found in the name; stays All when the name has no "master.",
            ''' "detail." or "report.".
            ''' </summary>
            Friend Prefix As SQLType

            Friend FieldName As String

            ''' <summary>
            ''' Field part before ";" (including any "\" suffix). It is set only when a cache format
            ''' follows, and TranslateColumns only adds a translated column when it is non-empty.
            ''' </summary>
            Friend Translation As String
            ''' <summary>
            ''' Text after the first ";" in the field part, which mirrors the ";" that
            ''' GetDataFieldName writes between translation and format.
            ''' </summary>
            Friend CacheFormat As String

            ''' <summary>
            ''' Text in front of the section keyword, e.g. a template prefix such as "T1" in
            ''' "T1Master.Amount".
            ''' </summary>
            Friend AdditionalPrefix As String

        End Structure

        ''' <summary>
        ''' All means "no section": AddDataField and AddDataFields ignore it, GetPrefix maps it to
        ''' "", and DataFields(All) returns the combined hashtable.
        ''' </summary>
        Public Enum SQLType As Byte
            All = 0
            Master = 1
            Detail = 2
            Report = 3
        End Enum

        ''' <summary>
        ''' Working copies of the engine's SQL. Init fills them with their placeholders already
        ''' replaced, and GetData reads them.
        ''' </summary>
        Private m_SQLMaster As String
        Private m_SQLDetail As String

        ''' <summary>
        ''' Result tables of the last GetData: master is element 0 and detail is element 1 of
        ''' Portal.GetTables. The report table is built locally by FillReportTable.
        ''' </summary>
        Private m_TableMaster As Table
        Private m_TableDetail As Table
        Private m_TableReport As Table

        ''' <summary>
        ''' m_DataFields holds every field of all sections keyed by full prefixed name. The three
        ''' section tables hold the same names for one section each, and the detail table stores a
        ''' column index instead of a value.
        ''' </summary>
        Private m_DataFields As New Hashtable
        Private m_MasterDataFields As New Hashtable
        Private m_DetailDataFields As New Hashtable
        Private m_ReportDataFields As New Hashtable
        ''' <summary>
        ''' Restriction values by key. ReplaceSQLFilters reads "DateFrom" and "DateUntil" as dates.
        ''' </summary>
        Private m_ReportRestrictions As New Hashtable

        Protected m_RE As ReportEngine

        ''' <summary>
        ''' Comma-separated ID lists that ReplaceBW2Constants puts into [{SelectedItemIDs}],
        ''' [{SelectedItemIDs2}] and [{SelectedItemIDs3}].
        ''' </summary>
        Private m_SelectedIDs As String = ""
        Private m_SelectedIDs2 As String = ""
        Private m_SelectedIDs3 As String = ""

        ''' <summary>
        ''' Becomes True once any SQL run through ReplaceSQLFilters contains a report date
        ''' placeholder, and is never set back to False.
        ''' </summary>
        Private m_HasDateRestriction As Boolean = False

        ''' <summary>
        ''' Must run before GetData. Restrictions are set before any SQL replacement, the ID lists
        ''' before ReplaceIDs, and ReplaceIDs before ReplaceSQL, because ReplaceSQL consumes both
        ''' the [{Item_ID}] result and m_SelectedIDs.
        ''' </summary>
        Friend Sub Init(ByVal RE As ReportEngine, Optional ByVal htRestrictions As Hashtable = Nothing)
            m_RE = RE
            If htRestrictions Is Nothing Then
                htRestrictions = New Hashtable
            End If
            ' Default restrictions are added only when the caller supplied none. An empty
            ' Hashtable passed in receives the defaults itself, while a non-empty one skips
            ' OnSetReportRestrictions completely.
            If htRestrictions.Count = 0 Then
                OnSetReportRestrictions(htRestrictions)
            End If
            m_ReportRestrictions = htRestrictions

            m_SQLMaster = RE.SQLMaster
            m_SQLDetail = RE.SQLDetail
            ' Runs after the SQL has been copied, so an override can change the text through
            ' SQLMaster and SQLDetail before any placeholder is replaced.
            OnGettingSQL()

            m_SelectedIDs = SetIDsString(m_RE.DefaultIDs)
            m_SelectedIDs2 = SetIDsString(m_RE.DefaultIDs2)
            m_SelectedIDs3 = SetIDsString(m_RE.DefaultIDs3)

            ' Each template's SQL restarts from SQLDefault, so calling Init again starts from
            ' unreplaced text. The entry is read into a local, changed and written back into
            ' RE.Templates.
            For i As Integer = 0 To RE.Templates.Count - 1
                Dim Template As ReportEngine.ReportTemplateInfo = CType(RE.Templates(i), ReportEngine.ReportTemplateInfo)
                Template.SQL = Template.SQLDefault
                RE.Templates(i) = Template
            Next

            ' In Dataset orientation this writes the preview ID into [{Item_ID}]. In Selection
            ' orientation it replaces the first selected-ID list with the preview IDs.
            Call ReplaceIDs(m_RE.PreviewIDs)

            m_SQLMaster = ReplaceSQL(m_SQLMaster)
            ' Only the detail statement gets the selected sub-report filters and the
            ' read-permission check; master and template SQL are replaced without them.
            m_SQLDetail = ReplaceSQL(m_SQLDetail, Me.ReportEngine.SelectedSubReportFilters, True)
            For i As Integer = 0 To RE.Templates.Count - 1
                Dim Template As ReportEngine.ReportTemplateInfo = CType(RE.Templates(i), ReportEngine.ReportTemplateInfo)
                Template.SQL = ReplaceSQL(Template.SQL)
                RE.Templates(i) = Template
            Next

            OnInit()
        End Sub

        ''' <summary>
        ''' Default range is January 1 to December 31 of the current year. Hashtable.Add throws on
        ''' an existing key, so this relies on Init calling it only for an empty table.
        ''' </summary>
        Protected Overridable Sub OnSetReportRestrictions(ByVal htRestrictions As Hashtable)
            htRestrictions.Add("DateFrom", New Date(Date.Now.Year, 1, 1))
            htRestrictions.Add("DateUntil", New Date(Date.Now.Year, 12, 31))
        End Sub

        ''' <summary>
        ''' Hook called after the raw SQL is copied and before any replacement takes place.
        ''' </summary>
        Protected Overridable Sub OnGettingSQL()
        End Sub

        ''' <summary>
        ''' Hook called at the end of Init, after all SQL has been replaced.
        ''' </summary>
        Protected Overridable Sub OnInit()
        End Sub

        ''' <summary>
        ''' On Error Resume Next lets the remaining clears run even if one of them fails. It clears
        ''' the field hashtables, clears and releases the master and detail tables, and drops the
        ''' engine reference.
        ''' </summary>
        Public Overridable Overloads Sub Dispose() Implements IDisposable.Dispose
            On Error Resume Next
            m_RE = Nothing
            m_DataFields.Clear()
            m_MasterDataFields.Clear()
            m_DetailDataFields.Clear()
            m_ReportDataFields.Clear()

            If m_TableDetail IsNot Nothing Then
                m_TableDetail.Clear()
                m_TableDetail = Nothing
            End If
            If m_TableMaster IsNot Nothing Then
                m_TableMaster.Clear()
                m_TableMaster = Nothing
            End If

        End Sub

        Public ReadOnly Property ReportEngine As ReportEngine
            Get
                Return m_RE
            End Get
        End Property

        Public Property SQLMaster As String
            Get
                Return m_SQLMaster
            End Get
            Set(ByVal Value As String)
                m_SQLMaster = Value
            End Set
        End Property

        Public Property SQLDetail As String
            Get
                Return m_SQLDetail
            End Get
            Set(ByVal Value As String)
                m_SQLDetail = Value
            End Set
        End Property

        Public Property TableMaster As Table
            Get
                Return m_TableMaster
            End Get
            Set(ByVal Value As Table)
                m_TableMaster = Value
            End Set
        End Property
        Public Property TableDetail As Table
            Get
                Return m_TableDetail
            End Get
            Set(ByVal Value As Table)
                m_TableDetail = Value
            End Set
        End Property
        Public Property TableReport As Table
            Get
                Return m_TableReport
            End Get
            Set(ByVal Value As Table)
                m_TableReport = Value
            End Set
        End Property

        Public ReadOnly Property HasDateRestriction As Boolean
            Get
                Return m_HasDateRestriction
            End Get
        End Property


        Public ReadOnly Property Restrictions As Hashtable
            Get
                Return m_ReportRestrictions
            End Get
        End Property

        ''' <summary>
        ''' Returns the hashtable for the requested section, with All giving the combined one. A
        ''' value outside the enum returns Nothing.
        ''' </summary>
        Public ReadOnly Property DataFields(Optional ByVal SQLType As SQLType = SQLType.All) As Hashtable
            Get
                Select Case SQLType
                    Case SQLType.All
                        Return m_DataFields
                    Case SQLType.Master
                        Return m_MasterDataFields
                    Case SQLType.Detail
                        Return m_DetailDataFields
                    Case SQLType.Report
                        Return m_ReportDataFields
                End Select
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' A CompanyID of 0 means no company and returns the base currency's ID. Any other ID
        ''' returns the currency of that company.
        ''' </summary>
        Public Function GetCurrency(ByVal CompanyID As Long) As Long
            If CompanyID = 0 Then
                Return Nortavex.Business.CurrencyCalculatorFactory.Instance.BaseCurrency.Id
            Else
                Return Nortavex.Business.CurrencyCalculatorFactory.Instance.GetCompanyCurrency(CompanyID).Id
            End If
        End Function

        ''' <summary>
        ''' Turns Nothing into String.Empty and returns any other text unchanged.
        ''' </summary>
        Private Function GetStatement(ByVal SQL As String, ByVal Columns As Hashtable) As String
            If String.IsNullOrEmpty(SQL) Then
                Return String.Empty
            Else
                Return SQL
            End If
        End Function

        ''' <summary>
        ''' Calls Clear on the master, detail and every template table left from a previous GetData,
        ''' writing each template entry back after clearing.
        ''' </summary>
        Private Sub ClearTables()
            If m_TableMaster IsNot Nothing Then m_TableMaster.Clear()
            If m_TableDetail IsNot Nothing Then m_TableDetail.Clear()
            For i As Integer = 0 To m_RE.Templates.Count - 1
                Dim Template As ReportEngine.ReportTemplateInfo = CType(m_RE.Templates(i), ReportEngine.ReportTemplateInfo)
                If Template.Table IsNot Nothing Then
                    Template.Table.Clear()
                    m_RE.Templates(i) = Template
                End If
            Next
        End Sub

        ''' <summary>
        ''' Elements are placed by position, matching the SQL array built in GetData: 0 is master, 1
        ''' is detail, 2 + i is template i. The array must have at least 2 + Templates.Count
        ''' elements. Otherwise the indexer throws and GetData's Catch handles it.
        ''' </summary>
        Private Sub FillTables(ByVal Tables() As Table)
            m_TableMaster = Tables(0)
            m_TableDetail = Tables(1)
            For i As Integer = 0 To m_RE.Templates.Count - 1
                Dim Template As ReportEngine.ReportTemplateInfo = CType(m_RE.Templates(i), ReportEngine.ReportTemplateInfo)
                Template.Table = Tables(i + 2)
                m_RE.Templates(i) = Template
            Next
            FillReportTable()
        End Sub

        ''' <summary>
        ''' The single-row report table is created on the first call only; later calls just refresh
        ''' row 0. ReportAsPdf is stored as 1 or 0 in a long column, and RuntimeDataRowIndex starts
        ''' at 0.
        ''' </summary>
        Private Sub FillReportTable()
            If m_TableReport Is Nothing Then
                m_TableReport = New Table
                m_TableReport.Columns.Add("ReportFileName", BW2Global.DataTypeEnum.tString)
                m_TableReport.Columns.Add("ReportName", BW2Global.DataTypeEnum.tString)
                m_TableReport.Columns.Add("ReportToday", BW2Global.DataTypeEnum.tDate)
                m_TableReport.Columns.Add("ReportAdditionalCaption1", BW2Global.DataTypeEnum.tString)
                m_TableReport.Columns.Add("ReportAdditionalCaption2", BW2Global.DataTypeEnum.tString)
                m_TableReport.Columns.Add("ReportAdditionalCaption3", BW2Global.DataTypeEnum.tString)
                m_TableReport.Columns.Add("RuntimeDataRowIndex", BW2Global.DataTypeEnum.tLong)
                m_TableReport.Columns.Add("ReportAsPdf", BW2Global.DataTypeEnum.tLong)
                m_TableReport.Rows.Add(1)
            End If
            m_TableReport.SetValue(0, "ReportFileName", Me.ReportEngine.ReportFile)
            m_TableReport.SetValue(0, "ReportName", Me.ReportEngine.ReportName)
            m_TableReport.SetValue(0, "ReportToday", Date.Today)
            m_TableReport.SetValue(0, "ReportAdditionalCaption1", Me.ReportEngine.ReportAdditionalCaption1)
            m_TableReport.SetValue(0, "ReportAdditionalCaption2", Me.ReportEngine.ReportAdditionalCaption2)
            m_TableReport.SetValue(0, "ReportAdditionalCaption3", Me.ReportEngine.ReportAdditionalCaption3)
            m_TableReport.SetValue(0, "RuntimeDataRowIndex", 0)
            m_TableReport.SetValue(0, "ReportAsPdf", If(Me.ReportEngine.ReportAsPdf, 1, 0))
        End Sub

        Protected Overridable Sub OnGettingData()
        End Sub

        Protected Overridable Sub OnBeforeGetData()
        End Sub

        Protected Overridable Sub OnAfterGetData()
        End Sub

        ''' <summary>
        ''' Loads all report data: it clears the tables, builds one statement per table, fetches
        ''' them in one call, distributes the results and translates columns. The hooks run before
        ''' the SQL is built, after the tables are filled, and at the end. Any exception is written
        ''' to the user trace and swallowed, so tables may be left partly filled.
        ''' </summary>
        Public Sub GetData(ByVal MasterColumns As Hashtable, ByVal DetailColumns As Hashtable)
            Try
                ClearTables()
                OnBeforeGetData()
                'Erzeuge je nach Inset/Involve/Multiselect entsprechende SQLs für Master bzw. Detail
                Dim SQL(1 + m_RE.Templates.Count) As String
                ' In design mode each statement goes through DefinitionBase.GetDefinitionSQL with
                ' the business item and object ID. Otherwise GetStatement passes the prepared text
                ' through.
                If m_RE.InDesignMode Then
                    SQL(0) = DefinitionBase.GetDefinitionSQL(m_SQLMaster, m_RE.BusinessItem, m_RE.ReportBusinessObjectID)
                    SQL(1) = DefinitionBase.GetDefinitionSQL(m_SQLDetail, m_RE.BusinessItem, m_RE.ReportBusinessObjectID)
                    For i As Integer = 0 To m_RE.Templates.Count - 1
                        SQL(2 + i) = DefinitionBase.GetDefinitionSQL(CType(m_RE.Templates(i), ReportEngine.ReportTemplateInfo).SQL, m_RE.BusinessItem, m_RE.ReportBusinessObjectID)
                    Next
                Else
                    SQL(0) = GetStatement(m_SQLMaster, MasterColumns)
                    SQL(1) = GetStatement(m_SQLDetail, DetailColumns)
                    For i As Integer = 0 To m_RE.Templates.Count - 1
                        Dim Template As ReportEngine.ReportTemplateInfo = CType(m_RE.Templates(i), ReportEngine.ReportTemplateInfo)
                        SQL(2 + i) = GetStatement(Template.SQL, Template.Fields)
                    Next
                End If

                'lese alle benötigenten Daten ein. Die Ergebnis-Tabellen werden nach den SQLs indiziert gespeichert
                Dim Tables() As Table = m_RE.Portal.GetTables(SQL)
                FillTables(Tables)

                'NEUE Tabelle erzeugen
                OnGettingData()

                'Übersetzung der Spalten derjenigen Tabellen, die übersetzt werden müssen
                If m_RE.InDesignMode = False Then
                    ' Translated columns are added only outside design mode and only to tables
                    ' that returned rows; each table uses its own column map.
                    If m_TableMaster IsNot Nothing AndAlso m_TableMaster.RowCount > 0 Then TranslateColumns(m_TableMaster, MasterColumns)
                    If m_TableDetail IsNot Nothing AndAlso m_TableDetail.RowCount > 0 Then TranslateColumns(m_TableDetail, DetailColumns)
                    For i As Integer = 0 To m_RE.Templates.Count - 1
                        Dim Template As ReportEngine.ReportTemplateInfo = CType(m_RE.Templates(i), ReportEngine.ReportTemplateInfo)
                        If Template.Table IsNot Nothing AndAlso Template.Table.RowCount > 0 Then
                            TranslateColumns(Template.Table, Template.Fields)
                            m_RE.Templates(i) = Template
                        End If
                    Next
                End If

                'Berechnete und Controldatenfelder lesen
                OnAfterGetData()

            Catch ex As Exception
                ' Errors go to the portal's user trace for the report's business item instead of
                ' reaching the caller.
                m_RE.Portal.Trace.UserTrace(ex, m_RE.BusinessItem)
            End Try
        End Sub

        Protected Overridable Sub OnAddDataFields(ByVal DataFieldName As String)
        End Sub

        Protected Overridable Sub OnAfterAddDataFields()
        End Sub

        ''' <summary>
        ''' Builds the key as AdditionalPrefix &amp; section keyword &amp; Name, e.g. "T1", Master
        ''' and "Amount" give "T1Master.Amount". An empty name or the All section adds nothing. An
        ''' existing name keeps its first value, and OnAddDataFields is not called again for it.
        ''' </summary>
        Protected Overloads Sub AddDataField(ByVal Type As SQLType, ByVal Name As String, Optional ByVal AdditionalPrefix As String = "", Optional ByVal Value As Object = Nothing)
            If Name = "" Then Exit Sub
            If Type = SQLType.All Then Exit Sub

            Name = AdditionalPrefix & GetPrefix(Type) & Name
            If m_DataFields.ContainsKey(Name) = False Then
                OnAddDataFields(Name)
                m_DataFields.Add(Name, Value)
                Select Case Type
                    Case SQLType.Master
                        m_MasterDataFields(Name) = Value
                    Case SQLType.Detail
                        m_DetailDataFields(Name) = Value
                    Case SQLType.Report
                        m_ReportDataFields(Name) = Value
                End Select
            End If
        End Sub

        ''' <summary>
        ''' Adds one field per column of Table and, unlike AddDataField, overwrites existing
        ''' entries. OnAddDataFields runs for every non-empty name, including repeated ones. A
        ''' Nothing table or the All section adds nothing.
        ''' </summary>
        Protected Overloads Sub AddDataFields(ByVal Table As Table, ByVal Type As SQLType, Optional ByVal AdditionalPrefix As String = "")
            If Table Is Nothing Then Exit Sub
            If Type = SQLType.All Then Exit Sub

            For i As Integer = 0 To Table.Columns.Count - 1
                Dim Name As String = GetDataFieldName(Table.Columns.Column(i), Type, AdditionalPrefix)
                If Name <> "" Then
                    OnAddDataFields(Name)
                    Select Case Type
                        Case SQLType.Master
                            Dim Value As Object = Nothing
                            ' Master and report fields take their value from the first row; a
                            ' table without rows gives Nothing.
                            If Table.RowCount > 0 Then
                                Value = Table.GetValue(0, i)
                            End If
                            m_DataFields(Name) = Value
                            m_MasterDataFields(Name) = Value
                        Case SQLType.Detail
                            'Für Detail-Spalten immer 2 verschiedene Hashtables anlegen (erste Zeile + dazugehörige Spaltennummer in der Detailtabelle)
                            m_DataFields(Name) = Nothing
                            ' The detail hashtable stores the column index i, so the value can be
                            ' read per row later.
                            m_DetailDataFields(Name) = i
                        Case SQLType.Report
                            Dim Value As Object = Nothing
                            If Table.RowCount > 0 Then
                                Value = Table.GetValue(0, i)
                            End If
                            m_DataFields(Name) = Value
                            m_ReportDataFields(Name) = Value
                    End Select
                End If
            Next
        End Sub

        ''' <summary>
        ''' Only the combined hashtable is cleared here, so the section hashtables keep names from
        ''' earlier calls. Each template table is added as a Master section under the template's
        ''' Prefix, e.g. prefix "T1" gives "T1Master.Col". Report fields come last, and the returned
        ''' object is the internal hashtable itself.
        ''' </summary>
        Public Function GetDataFields() As Hashtable
            m_DataFields.Clear()

            AddDataFields(m_TableMaster, SQLType.Master)
            AddDataFields(m_TableDetail, SQLType.Detail)

            For i As Integer = 0 To m_RE.Templates.Count - 1
                Dim Template As ReportEngine.ReportTemplateInfo = CType(m_RE.Templates(i), ReportEngine.ReportTemplateInfo)
                AddDataFields(Template.Table, SQLType.Master, Template.Prefix)
            Next

            'Reportspalten
            AddDataFields(m_TableReport, SQLType.Report)

            OnAfterAddDataFields()

            Return m_DataFields
        End Function

        ''' <summary>
        ''' Calls GetDataFields and returns a new hashtable that maps each field name to itself,
        ''' dropping the values.
        ''' </summary>
        Public Function GetDataDefinitionFields() As Hashtable
            Dim Collection As Hashtable = GetDataFields()
            Dim result As New Hashtable
            If Collection IsNot Nothing Then
                Dim [Enum] As IEnumerator = Collection.Keys.GetEnumerator
                While [Enum].MoveNext
                    result([Enum].Current) = [Enum].Current
                End While
            End If
            Return result
        End Function

        ''' <summary>
        ''' Parses a data field name. InStr is 1-based and case-insensitive. For
        ''' "T1Master.Amount;fmt", "master." is found at 3, Substring(9) gives "Amount;fmt" and
        ''' Substring(0, 2) gives "T1". The ";" split then gives CacheFormat "fmt", FieldName
        ''' "Amount" and Translation "Amount". With "Name\X;fmt", Translation stays "Name\X" and
        ''' FieldName becomes "Name". An empty input returns a default Field.
        ''' </summary>
        Public Shared Function GetDataFieldStructure(ByVal DataField As String) As Field
            Dim Result As Field
            If DataField <> "" Then
                Dim CurrentType As SQLType = SQLType.All
                Dim CurrentField As String = DataField
                Dim AdditionalPrefix As String = ""


                ' Keywords are tried in the order master, detail, report, so the first of them
                ' found anywhere in the name decides the section.
                Dim HasPrefix As Integer = InStr(DataField, "master.", CompareMethod.Text)
                If HasPrefix > 0 Then
                    CurrentType = SQLType.Master
                    CurrentField = DataField.Substring(HasPrefix + 6)
                    AdditionalPrefix = DataField.Substring(0, HasPrefix - 1)
                Else
                    HasPrefix = InStr(DataField, "detail.", CompareMethod.Text)
                    If HasPrefix > 0 Then
                        CurrentType = SQLType.Detail
                        CurrentField = DataField.Substring(HasPrefix + 6)
                        AdditionalPrefix = DataField.Substring(0, HasPrefix - 1)
                    Else
                        HasPrefix = InStr(DataField, "report.", CompareMethod.Text)
                        If HasPrefix > 0 Then
                            CurrentType = SQLType.Report
                            CurrentField = DataField.Substring(HasPrefix + 6)
                            AdditionalPrefix = DataField.Substring(0, HasPrefix - 1)
                        Else
                            ' With no section keyword, CurrentField is still the whole input, so
                            ' FieldName is the input cut only at ";" and "\".
                            Dim pointPos As Integer = DataField.IndexOf(".")
                            If pointPos >= 0 Then
                                DataField = DataField.Substring(pointPos + 1)
                            End If

                        End If
                    End If
                End If
                Dim CacheFormat As String = ""

                Dim separatorPos As Integer = CurrentField.IndexOf(";")
                If separatorPos <> -1 Then
                    CacheFormat = CurrentField.Substring(separatorPos + 1)
                    CurrentField = CurrentField.Substring(0, separatorPos)
                End If

                Dim Translation As String = ""
                If CacheFormat <> "" Then Translation = CurrentField

                Dim separatorPos2 As Integer
                separatorPos2 = CurrentField.IndexOf("\")
                If (separatorPos2 <> -1) Then
                    CurrentField = CurrentField.Substring(0, separatorPos2)
                End If

                With Result
                    .Prefix = CurrentType
                    .AdditionalPrefix = AdditionalPrefix
                    .FieldName = CurrentField
                    .Translation = Translation
                    .CacheFormat = CacheFormat
                End With
            End If
            Return Result
        End Function

        ''' <summary>
        ''' Gives the section keyword that AddDataField and GetDataFieldName put into field names.
        ''' GetDataFieldStructure finds these keywords again without regard to case.
        ''' </summary>
        Friend Shared Function GetPrefix(ByVal Type As SQLType) As String
            Select Case Type
                Case SQLType.Master
                    Return "Master."
                Case SQLType.Detail
                    Return "Detail."
                Case SQLType.Report
                    Return "Report."
                Case Else
                    Return ""
            End Select
        End Function

        ''' <summary>
        ''' A translated column is named Prefix &amp; Translation &amp; ";" &amp; TranslateFormat,
        ''' which GetDataFieldStructure splits back at the ";". Other columns use Prefix &amp;
        ''' column name. An empty prefix returns "", and AddDataFields skips that name.
        ''' </summary>
        Private Function GetDataFieldName(ByVal Col As Column, ByVal Type As SQLType, Optional ByVal AdditionalPrefix As String = "") As String
            Dim Prefix As String = AdditionalPrefix & GetPrefix(Type)
            If Prefix = "" Then Return ""
            If Col.IsTranslated Then
                Return Prefix & Col.Translation & ";" & Col.TranslateFormat
            Else
                Return Prefix & Col.Name
            End If
        End Function

        ''' <summary>
        ''' Sets the table's language and then adds a related column for each mapped field that
        ''' exists in the table and has a Translation. Each value in Columns is cast to Field. If
        ''' "Translated_Amount" and "Translated_Amount1" already exist, the next one is named
        ''' "Translated_Amount2".
        ''' </summary>
        Private Sub TranslateColumns(ByVal Table As Table, ByVal Columns As Hashtable)
            If Table IsNot Nothing Then
                Table.LanguageNumber = Me.ReportEngine.LanguageNumber
                Dim en As IEnumerator = Columns.Keys.GetEnumerator
                While en.MoveNext()
                    Dim DataField As Field = CType(Columns.Item(en.Current), Field)
                    If Table.Columns.Exists(DataField.FieldName) AndAlso DataField.Translation <> "" Then
                        Dim colName As String = "Translated_" & DataField.FieldName
                        If Table.Columns.Exists(colName) Then
                            Dim index As Integer = 1
                            While Table.Columns.Exists(colName & index)
                                index += 1
                            End While
                            colName &= index
                        End If
                        Table.Columns.AddRelated(colName, DataField.FieldName, DataField.CacheFormat, DataField.Translation, m_RE.Portal)
                    End If
                End While
            End If
        End Sub

#Region "SQL-Parser"
        ''' <summary>
        ''' Order matters: the business item replaces its own tokens first, then the ID and
        ''' sub-query constants are filled in. Sub-report filters, date and PDF tokens follow. A
        ''' final business item pass uses typed extra replacements.
        ''' </summary>
        Public Function ReplaceSQL(ByVal SQL As String, Optional ByVal SubReportFilters As Hashtable = Nothing, Optional ByVal CheckAuthorization As Boolean = False) As String
            'BusinessObjects ersetzen einsetzen
            SQL = m_RE.BusinessItem.ReplaceSQL(SQL)
            SQL = ReplaceBW2Constants(SQL)
            'SubReport
            If SQL <> "" AndAlso m_RE.IsSubReport Then
                SQL = ReplaceSubReportSQLFilters(SQL, SubReportFilters)
                If CheckAuthorization Then
                    If m_RE.Orientation = ReportEngine.ReportOrientation.Dataset Then
                        'wird bei der vorschau gecheckt, ob man die berechtigung auf das block item versteckt wir.
                        Dim MasterBusinessID As Long = 0
                        Try
                            ' A numeric SubQueryPropValue is taken as the master item ID and any
                            ' other value is resolved as a GUID. Any failure falls back to 0.
                            Dim SubQueryPropValue As String = m_RE.SubReportProperties.SubQueryPropValue
                            If SubQueryPropValue <> "" Then
                                If IsNumeric(SubQueryPropValue) Then
                                    MasterBusinessID = CLng(SubQueryPropValue)
                                Else
                                    MasterBusinessID = m_RE.Portal.GetItemIDbyGUID(SubQueryPropValue)
                                End If
                            End If
                        Catch
                            MasterBusinessID = 0
                        End Try

                        ' Without read permission on the report's security group, "1=0" is added
                        ' to the WHERE part so the query returns no rows. ReportAuthorized is set
                        ' to False.
                        If Not m_RE.Portal.User.HasPermission(m_RE.ReportSecurityGroupGuid, Nortavex.ObjectModel.ItemPermission.Read, , MasterBusinessID) Then
                            SQL = Tools.TableUtilities.InsertIntoWherePart(SQL, "1=0")
                            m_RE.ReportAuthorized = False
                        End If
                    End If
                End If
            End If

            SQL = ReplaceSQLFilters(SQL)

            'Replacements einsetzen
            Dim Replacements As IDictionary = GetAdditionalReplacements(m_RE.Portal, m_RE.ReportBusinessObjectID)
            SQL = m_RE.BusinessItem.ReplaceSQL(SQL, True, Replacements)
            Return SQL
        End Function

        ''' <summary>
        ''' Empty SQL is returned unchanged. Each date placeholder is replaced only when its
        ''' restriction key exists, using the date part of the value formatted by GetTimeStamp with
        ''' ShortDate. Both date placeholders match without regard to case.
        ''' </summary>
        Private Function ReplaceSQLFilters(ByVal SQL As String) As String
            If SQL = String.Empty Then Return SQL

            If m_ReportRestrictions IsNot Nothing Then
                If m_ReportRestrictions.ContainsKey("DateFrom") Then
                    ' Checked before the replacement removes the placeholder. Once set, it stays
                    ' True for all later statements.
                    If Not m_HasDateRestriction Then m_HasDateRestriction = InStr(SQL, "[{ReportDateFrom}]", CompareMethod.Text) > 0
                    SQL = Replace(SQL, "[{ReportDateFrom}]", BusinessObjects.BusinessProperty.GetTimeStamp(CDate(m_ReportRestrictions.Item("DateFrom")).Date, DateFormat.ShortDate), , , CompareMethod.Text)
                End If

                If m_ReportRestrictions.ContainsKey("DateUntil") Then
                    If Not m_HasDateRestriction Then m_HasDateRestriction = InStr(SQL, "[{ReportDateUntil}]", CompareMethod.Text) > 0
                    SQL = Replace(SQL, "[{ReportDateUntil}]", BusinessObjects.BusinessProperty.GetTimeStamp(CDate(m_ReportRestrictions.Item("DateUntil")).Date, DateFormat.ShortDate), , , CompareMethod.Text)
                End If
            End If

            ' This Replace uses the default binary comparison, so only the exact spelling
            ' [{ReportAsPdf}] is replaced.
            SQL = Replace(SQL, "[{ReportAsPdf}]", If(m_RE.ReportAsPdf, "1", "0"))

            Return SQL
        End Function

        ''' <summary>
        ''' Collects restrictions and inserts each into the WHERE part separately.
        ''' SubQueryRestriction comes first. When nothing is selected, CombineOR is False and no
        ''' filter counts as selected, so only RestrictAlways filters apply, as negations. The text
        ''' is then run through the constants and business item replacement again, so tokens inside
        ''' filter text are resolved.
        ''' </summary>
        Private Function ReplaceSubReportSQLFilters(ByVal SQL As String, ByVal SelectedSubReportFilters As Hashtable) As String
            Dim arRestrictions As New ArrayList
            If m_RE.SubReportProperties.SubQueryRestriction <> "" Then arRestrictions.Add(m_RE.SubReportProperties.SubQueryRestriction)

            Dim Filters As Hashtable = m_RE.SubReportProperties.Filters
            If Filters IsNot Nothing AndAlso Filters.Count > 0 Then
                Dim CombineOR As Boolean = Not (SelectedSubReportFilters Is Nothing OrElse SelectedSubReportFilters.Count = 0)
                'Sort by Groups
                Dim [Enum] As IEnumerator = Filters.Keys.GetEnumerator
                'Jede Gruppe wird einzeln abgehandelt
                While [Enum].MoveNext = True
                    Dim ht As Hashtable = CType(Filters([Enum].Current), Hashtable)

                    Dim ORConcatenated As String = ""
                    Dim NotSelectedConcatenated As String = ""

                    Dim SubEnum As IEnumerator = ht.Keys.GetEnumerator
                    'Jedes Kriterium wird einzeln abgehandelt
                    While SubEnum.MoveNext
                        Dim Filter As Reports.ReportBase.SubReportFilter = CType(ht(SubEnum.Current), Reports.ReportBase.SubReportFilter)
                        ' A filter counts as selected when the selection contains "FI_" plus its
                        ' CaptionKey, or its non-empty Key.
                        Dim Selected As Boolean = CombineOR AndAlso (SelectedSubReportFilters.ContainsKey("FI_" & Filter.CaptionKey) OrElse (Filter.Key <> "" AndAlso SelectedSubReportFilters.ContainsKey(Filter.Key)))
                        ' Consecutive OR filters of a group are collected: selected ones into
                        ' ORConcatenated and unselected RestrictAlways ones into
                        ' NotSelectedConcatenated. A non-OR filter or the end of the group writes
                        ' the run out. Runs form in the Hashtable's enumeration order.
                        If Filter.CombineAsOR Then
                            If Selected Then
                                'In dieser Gruppe ist das Feld selektiert
                                If ORConcatenated <> "" Then ORConcatenated &= " OR "
                                ORConcatenated &= " (" & Filter.SQLRestriction & ")"
                            Else
                                'In der Gruppe ist das Feld nicht selektiert
                                If Filter.RestrictAlways Then
                                    If NotSelectedConcatenated <> "" Then NotSelectedConcatenated &= " OR "
                                    NotSelectedConcatenated &= " (" & Filter.SQLRestriction & ")"
                                End If
                            End If
                        Else
                            ' A selected "a" and an unselected RestrictAlways "b" in one run
                            ' become "( (a) AND NOT ( (b)))".
                            If ORConcatenated <> "" OrElse NotSelectedConcatenated <> "" Then
                                'Da das letzte Kriterium kein OR war, wird der Ausdruck der Liste hinzugefügt
                                Dim Concatenated As String = ORConcatenated
                                If NotSelectedConcatenated <> "" Then
                                    If Concatenated <> "" Then Concatenated &= " AND NOT "
                                    Concatenated &= "(" & NotSelectedConcatenated & ")"
                                End If
                                arRestrictions.Add("(" & Concatenated & ")")
                                ORConcatenated = ""
                                NotSelectedConcatenated = ""
                            End If
                            ' A non-OR filter stands alone: "( r)" when selected, "( NOT (r))"
                            ' when unselected with RestrictAlways, and nothing otherwise.
                            If Selected Then
                                arRestrictions.Add("( " & Filter.SQLRestriction & ")")
                            Else
                                If Filter.RestrictAlways Then
                                    arRestrictions.Add("( NOT (" & Filter.SQLRestriction & "))")
                                End If
                            End If
                        End If
                    End While
                    ' The run still open at the end of a group is added in the same form, so no OR
                    ' filter of the group is lost.
                    If ORConcatenated <> "" OrElse NotSelectedConcatenated <> "" Then
                        'Am Ende einer Gruppe muss das letzte OR zum SQL hinzugefügt werden
                        Dim Concatenated As String = ORConcatenated
                        If NotSelectedConcatenated <> "" Then
                            If Concatenated <> "" Then Concatenated &= " AND "
                            Concatenated &= " NOT (" & NotSelectedConcatenated & ")"
                        End If
                        arRestrictions.Add("(" & Concatenated & ")")
                        ORConcatenated = ""
                        NotSelectedConcatenated = ""
                    End If
                End While
            End If

            If arRestrictions.Count > 0 Then
                For i As Integer = 0 To arRestrictions.Count - 1
                    SQL = Tools.TableUtilities.InsertIntoWherePart(SQL, CType(arRestrictions(i), String))
                Next
            End If

            SQL = ReplaceBW2Constants(SQL)

            SQL = m_RE.BusinessItem.ReplaceSQL(SQL)

            Return SQL
        End Function

        ''' <summary>
        ''' For each ID list, an empty list puts "0" into the placeholder. A list that is exactly
        ''' "0" turns only the form "IN ([{SelectedItemIDs}])" into "IS NULL" and leaves other
        ''' occurrences. Any other list is inserted as is, e.g. "5,7". All matching ignores case.
        ''' </summary>
        Private Function ReplaceBW2Constants(ByVal SQL As String) As String
            'IDs der selektierten Datensätze
            If m_SelectedIDs = "" Then
                SQL = Replace(SQL, "[{SelectedItemIDs}]", "0", , , CompareMethod.Text)
            ElseIf m_SelectedIDs = "0" Then
                SQL = Replace(SQL, "IN ([{SelectedItemIDs}])", "IS NULL", , , CompareMethod.Text)
            Else
                SQL = Replace(SQL, "[{SelectedItemIDs}]", m_SelectedIDs, , , CompareMethod.Text)
            End If
            If m_SelectedIDs2 = "" Then
                SQL = Replace(SQL, "[{SelectedItemIDs2}]", "0", , , CompareMethod.Text)
            ElseIf m_SelectedIDs2 = "0" Then
                SQL = Replace(SQL, "IN ([{SelectedItemIDs2}])", "IS NULL", , , CompareMethod.Text)
            Else
                SQL = Replace(SQL, "[{SelectedItemIDs2}]", m_SelectedIDs2, , , CompareMethod.Text)
            End If
            If m_SelectedIDs3 = "" Then
                SQL = Replace(SQL, "[{SelectedItemIDs3}]", "0", , , CompareMethod.Text)
            ElseIf m_SelectedIDs3 = "0" Then
                SQL = Replace(SQL, "IN ([{SelectedItemIDs3}])", "IS NULL", , , CompareMethod.Text)
            Else
                SQL = Replace(SQL, "[{SelectedItemIDs3}]", m_SelectedIDs3, , , CompareMethod.Text)
            End If

            'Subreport
            If m_RE.IsSubReport Then
                If m_RE.SubReportProperties.SubQueryPropValue <> "" Then
                    SQL = Replace(SQL, "[{ReportSubQuery}]", m_RE.SubReportProperties.SubQueryPropValue, , , CompareMethod.Text)
                ElseIf m_RE.SubReportProperties.SubQuerySQL <> "" Then
                    SQL = Replace(SQL, "[{ReportSubQuery}]", ReplaceSQL(m_RE.SubReportProperties.SubQuerySQL), , , CompareMethod.Text)
                Else
                    SQL = Replace(SQL, "[{ReportSubQuery}]", "0", , , CompareMethod.Text)
                End If
            End If
            Return SQL
        End Function

        ''' <summary>
        ''' Nothing or an empty array changes nothing. Dataset orientation uses only the first ID
        ''' for [{Item_ID}] in master, detail and templates, with templates again starting from
        ''' SQLDefault. Selection orientation replaces only the first selected-ID list.
        ''' </summary>
        Private Sub ReplaceIDs(ByVal IDs() As Long)
            'Ersetzt die Parameter im SQL

            If IDs IsNot Nothing AndAlso IDs.GetUpperBound(0) >= 0 Then
                Select Case m_RE.Orientation
                    Case ReportEngine.ReportOrientation.Dataset
                        Dim ID As Long = IDs(0)
                        m_SQLMaster = Replace(m_SQLMaster, "[{Item_ID}]", CStr(ID), 1, -1, CompareMethod.Text)
                        m_SQLDetail = Replace(m_SQLDetail, "[{Item_ID}]", CStr(ID), 1, -1, CompareMethod.Text)
                        For i As Integer = 0 To m_RE.Templates.Count - 1
                            Dim Template As ReportEngine.ReportTemplateInfo = CType(m_RE.Templates(i), ReportEngine.ReportTemplateInfo)
                            Template.SQL = Replace(Template.SQLDefault, "[{Item_ID}]", CStr(ID), 1, -1, CompareMethod.Text)
                            m_RE.Templates(i) = Template
                        Next
                    Case ReportEngine.ReportOrientation.Selection
                        m_SelectedIDs = SetIDsString(IDs)
                End Select
            End If
        End Sub

        ''' <summary>
        ''' Joins the IDs with commas, e.g. {12, 40, 7} gives "12,40,7". Nothing or an empty array
        ''' gives "", and a single ID 0 gives "0", which ReplaceBW2Constants treats as the IS NULL
        ''' case.
        ''' </summary>
        Private Function SetIDsString(ByVal IDs() As Long) As String
            'In Kommastring der IDs umwandeln
            Dim result As String = ""
            If IDs IsNot Nothing AndAlso IDs.GetUpperBound(0) >= 0 Then
                For i As Integer = 0 To IDs.GetUpperBound(0)
                    If result <> "" Then result &= ","
                    result &= IDs(i)
                Next
            End If
            Return result
        End Function
#End Region
        ''' <summary>
        ''' Maps each property name of a business object to a typed placeholder value. For a
        ''' business object group, all members are covered and a later member overwrites a name
        ''' already set. ID properties get a Long 0, none/integer/decimal get an Integer 0, dates
        ''' get Date.MinValue and all others the string "''". Keys ignore case, and ID 0 returns
        ''' Nothing.
        ''' </summary>
        Friend Shared Function GetAdditionalReplacements(ByVal Portal As BW2Browser.Portal, ByVal BItemID As Long) As IDictionary
            If BItemID = 0 Then Return Nothing

            Dim result As IDictionary = New Generic.Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)

            ' Starts as one empty entry, so a GUID that is neither a group nor an object yields an
            ' empty dictionary.
            Dim MembersGUID() As String = New String(0) {}

            Dim BusinessObjectGUID As String = Portal.GetItemGUIDbyID(BItemID)

            If Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(BusinessObjectGUID) Then
                ' A group's comma-separated member list is split here; empty entries are skipped
                ' in the loop below.
                MembersGUID = Split(Portal.ConfigurationInfo.BusinessObjectGroupInfos.Item(BusinessObjectGUID).MembersGUID, ",")
            ElseIf Portal.ConfigurationInfo.BusinessObjectInfos.Exists(BusinessObjectGUID) Then
                MembersGUID(0) = BusinessObjectGUID
            End If

            For i As Integer = 0 To MembersGUID.GetUpperBound(0)
                If MembersGUID(i) <> "" Then
                    ' Each non-empty member GUID is looked up directly in BusinessObjectInfos.
                    Dim BO As BW2Browser.Infos.BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos.Item(MembersGUID(i))
                    For p As Integer = 0 To BO.PropertyInfos.Count - 1
                        Select Case BO.PropertyInfos.Item(p).DataType
                            Case BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID
                                result(BO.PropertyInfos.Item(p).Name) = 0&
                            Case BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tNone,
                                    BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger,
                                    BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal
                                result(BO.PropertyInfos.Item(p).Name) = 0I
                            Case BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDate
                                result(BO.PropertyInfos.Item(p).Name) = Date.MinValue
                            Case Else
                                result(BO.PropertyInfos.Item(p).Name) = "''"
                        End Select
                    Next
                End If
            Next
            Return result
        End Function

    End Class

End Namespace
