' Caches a database's schema and the business object catalogue for one portal, so lookups need no
' further queries. Fill runs two schema queries and builds case-insensitive maps: all table.column
' pairs, specially typed columns, key-column tables with their prefixes, and prefix-to-table
' links. Four catalogue collections are created in the constructor and exposed as properties.
' Table-to-business-object lookups are cached per table, and OnBORemoving clears those entries.
' Fill must run before any table or column lookup gives results, and Dispose releases every map
' and collection.
Imports OblaTec.BW2Browser.Phases

Namespace Infos
    Partial Public Class ConfigurationInfo
        Implements IDisposable

        Private m_Portal As Portal

        Private m_TableInfos() As DatabaseTableInfo = {}
        ''' <summary>
        ''' Lowercased table name mapped to that table's index in m_TableInfos.
        ''' </summary>
        Private m_TableNames As New Hashtable
        Private m_BusinessObjectInfos As BusinessObjectInfos
        Private m_BusinessObjectGroupInfos As BusinessObjectGroupInfos
        Private m_BusinessSolutionInfos As BusinessSolutionInfos
        Private m_StorageGroupInfos As StorageGroupInfos
        ''' <summary>
        ''' Cache for GetBOFromTable: lowercased table name mapped to the array of business object
        ''' IDs using that table.
        ''' </summary>
        Private m_TableToBO As New Hashtable
        Private m_PrefixToTable As New Hashtable
        ''' <summary>
        ''' Lowercased "table.column" mapped to the table name as read from the schema.
        ''' </summary>
        Private m_Columns As New Hashtable
        ''' <summary>
        ''' Lowercased column name alone mapped to its lowercased data type, so the same column name
        ''' in several tables yields one entry.
        ''' </summary>
        Private m_SpecColumns As New Hashtable
        Friend m_BusinessIDs As New System.Collections.Hashtable

        Friend Sub New(ByVal Portal As Portal)
            m_Portal = Portal
            m_BusinessObjectInfos = New BusinessObjectInfos(m_Portal)
            m_BusinessSolutionInfos = New BusinessSolutionInfos(m_Portal)
            m_BusinessObjectGroupInfos = New BusinessObjectGroupInfos(m_Portal)
            m_StorageGroupInfos = New StorageGroupInfos(m_Portal)
        End Sub

        ''' <summary>
        ''' Each map and collection is set to Nothing, so the instance cannot be used for lookups
        ''' after this call.
        ''' </summary>
        Friend Sub Dispose() Implements IDisposable.Dispose
            m_Portal = Nothing

            m_BusinessIDs.Clear()
            m_BusinessIDs = Nothing

            m_BusinessObjectInfos.Dispose()
            m_BusinessObjectInfos = Nothing
            m_BusinessObjectGroupInfos.Dispose()
            m_BusinessObjectGroupInfos = Nothing
            m_BusinessSolutionInfos.Dispose()
            m_BusinessSolutionInfos = Nothing

            m_Columns.Clear()
            m_Columns = Nothing

            m_SpecColumns.Clear()
            m_SpecColumns = Nothing

            m_PrefixToTable.Clear()
            m_PrefixToTable = Nothing

            m_StorageGroupInfos.Dispose()
            m_StorageGroupInfos = Nothing

            m_TableToBO.Clear()
            m_TableToBO = Nothing

            m_TableInfos = Nothing
            m_TableNames = Nothing
        End Sub

        Public Function IsDBManagedColumn(ByVal columnname As String) As Boolean
            ' Checks only the column name, not the table, against the columns collected from the
            ' "speccols" query in Fill.
            Return m_SpecColumns.ContainsKey(columnname.ToLower(System.Globalization.CultureInfo.InvariantCulture))
        End Function

        Public Function IsBinaryPersistedTextColumn(ByVal columnname As String) As Boolean
            Return ("Activity_Remarks".Equals(columnname, StringComparison.InvariantCultureIgnoreCase))
        End Function

        Public Function IsBinaryPersistedTextColumnFormat(ByVal columnname As String) As Boolean
            Return "Activity_RemarksType".Equals(columnname, StringComparison.InvariantCultureIgnoreCase)
        End Function

        Public Function GetBinaryPersistedTextColumnFormat(ByVal columnName As String) As String
            If Not IsBinaryPersistedTextColumn(columnName) Then
                Throw New ArgumentException(String.Format("Column [{0}] does not contain binary persisted text. Format cannot be defined", columnName))
            End If
            Return "Activity_RemarksType"
        End Function

        Private Function IsKeyColumn(ByVal name As String) As Boolean
            Dim i As Integer = name.IndexOf("_")
            ' True only for names with exactly one underscore, not at the start, that end in
            ' "_id". For example "Cust_ID" passes, while "Cust_Ord_ID" (two underscores) and "_ID"
            ' (underscore at index 0) fail.
            Return (i > 0 AndAlso i = name.LastIndexOf("_") AndAlso name.EndsWith("_id", StringComparison.InvariantCultureIgnoreCase))
        End Function

        Friend Sub Fill()
            Dim Table As Tools.Table
            Dim i As Integer
            Dim j As Integer
            Dim columnname As String
            Dim datatype As String
            Dim DBScript As Database.DBScript = m_Portal.CreateDBScript
            Try
            DBScript.AutomaticCacheUpdate = False

            ' Adds to whatever timeout the script already has, because the two schema queries run
            ' in one batch.
            DBScript.Timeout += 60000
            DBScript.AddSelect("allcols", m_Portal.DBHelper.SelectSchemaColumns(SchemaColumns.TABLE_NAME Or SchemaColumns.COLUMN_NAME Or SchemaColumns.ORDINAL_POSITION, "", "", ""))
            DBScript.AddSelect("speccols", m_Portal.DBHelper.SelectSchemaColumns(SchemaColumns.TABLE_NAME Or SchemaColumns.COLUMN_NAME Or SchemaColumns.DATA_TYPE, "", "%Timestamp", "timestamp"))
            With DBScript.Execute

                m_TableNames = New Hashtable
                m_PrefixToTable = New Hashtable
                m_Columns = New Hashtable
                m_SpecColumns = New Hashtable

                Table = .GetTable("speccols")

                ' The table name is read but not used, because m_SpecColumns is keyed by column
                ' name alone.
                For i = 0 To Table.RowCount - 1
                    Dim tablename As String = Table.GetDisplayValue(i, "TABLE_NAME")
                    columnname = Table.GetDisplayValue(i, "COLUMN_NAME")
                    datatype = Table.GetDisplayValue(i, "DATA_TYPE")
                    m_SpecColumns.Item(columnname.ToLower(System.Globalization.CultureInfo.InvariantCulture)) = datatype.ToLower(System.Globalization.CultureInfo.InvariantCulture)
                Next

                Table = .GetTable("allcols")
                j = 0

                For i = 0 To Table.RowCount - 1
                    Dim tablename As String = Table.GetDisplayValue(i, "TABLE_NAME")
                    columnname = Table.GetDisplayValue(i, "COLUMN_NAME")
                    ' Hashtable.Add raises an exception if the same lowercased table.column pair
                    ' appears twice.
                    m_Columns.Add((tablename & "." & columnname).ToLower(System.Globalization.CultureInfo.InvariantCulture), tablename)
                    ' The first pass only counts key columns so that m_TableInfos can be sized
                    ' exactly. With no key columns, ReDim (-1) leaves an empty array.
                    If IsKeyColumn(columnname) Then
                        j = j + 1
                    End If
                Next

                ReDim m_TableInfos(j - 1)

                j = 0
                ' The second pass walks the rows in the same order as the first, so j ends at the
                ' array length and each key column fills one slot.
                For i = 0 To Table.RowCount - 1
                    columnname = Table.GetDisplayValue(i, "COLUMN_NAME")
                    If IsKeyColumn(columnname) Then
                        With m_TableInfos(j)
                            .Name = Table.GetDisplayValue(i, "TABLE_NAME")
                            Try
                                ' Keeps the text up to and including the underscore, so "Cust_ID"
                                ' gives the prefix "Cust_".
                                .Prefix = columnname.Substring(0, columnname.IndexOf("_") + 1)
                            Catch
                                .Prefix = columnname
                            End Try
                            If .Prefix <> "" Then
                                ' When two tables share a prefix, a table whose name starts with
                                ' "tbw2" takes over the mapping. Otherwise the first table found
                                ' keeps it, and the clash is logged in both cases.
                                If m_PrefixToTable.ContainsKey(.Prefix.ToLower(System.Globalization.CultureInfo.InvariantCulture)) Then
                                    Dim TableName As String = m_PrefixToTable.Item(.Prefix.ToLower(System.Globalization.CultureInfo.InvariantCulture))
                                    If .Name.StartsWith("tbw2", StringComparison.InvariantCultureIgnoreCase) Then
                                        m_PrefixToTable.Item(.Prefix.ToLower(System.Globalization.CultureInfo.InvariantCulture)) = .Name
                                    Else
                                        'Keep old one
                                    End If
                                    m_Portal.Trace.Log("FATAL: Duplicate Column Name Prefix " & .Prefix & " in " & .Name & " and " & TableName, Me)
                                Else
                                    m_PrefixToTable.Add(.Prefix.ToLower(System.Globalization.CultureInfo.InvariantCulture), .Name)
                                End If
                            End If

                            ' Stores the slot index for GetTableInfo. Add raises an exception if
                            ' the same table name is added a second time.
                            m_TableNames.Add(.Name.ToLower(System.Globalization.CultureInfo.InvariantCulture), j)

                            j = j + 1
                        End With
                    End If
                Next
            End With
            Finally
                ' The script is disposed even when a query or a map insert throws.
                DBScript.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' As the default property it can be called as config(table, column). For example, ("Cust",
        ''' "Name") looks up the key "cust.name".
        ''' </summary>
        Default Public ReadOnly Property DBColumnExists(ByVal table As String, ByVal column As String) As Boolean
            Get
                Return m_Columns.ContainsKey((table & "." & column).ToLower(System.Globalization.CultureInfo.InvariantCulture))
            End Get
        End Property

        ''' <summary>
        ''' Scans every column key for one ending in ".column" and returns the lowercased table part
        ''' of the first match. Hashtable enumeration order decides which table wins when several
        ''' share the column, and Nothing is returned when none match.
        ''' </summary>
        Public Function GetTableByColumn(ByVal column As String) As String
            column = "." & column.ToLower(System.Globalization.CultureInfo.InvariantCulture)
            Dim Key As String
            For Each DictionaryEntry As DictionaryEntry In m_Columns
                If CStr(DictionaryEntry.Key).EndsWith(column) Then
                    Key = Split(CStr(DictionaryEntry.Key), ".")(0)
                    Exit For
                End If
            Next
            Return key
        End Function

        ''' <summary>
        ''' Searches business objects first, then business object groups, and returns Nothing when
        ''' neither has the GUID.
        ''' </summary>
        Friend Function GetBrowseInfo(ByVal GUID As String) As IBrowseable
            If m_BusinessObjectInfos.Exists(GUID) Then
                Return m_BusinessObjectInfos.Item(GUID)
            ElseIf m_BusinessObjectGroupInfos.Exists(GUID) Then
                Return m_BusinessObjectGroupInfos.Item(GUID)
            End If
        End Function

        Public ReadOnly Property BusinessObjectInfos() As BusinessObjectInfos
            <System.Diagnostics.DebuggerStepThrough()> Get
                Return m_BusinessObjectInfos
            End Get
        End Property

        Public ReadOnly Property BusinessSolutionInfos() As BusinessSolutionInfos
            <System.Diagnostics.DebuggerStepThrough()> Get
                Return m_BusinessSolutionInfos
            End Get
        End Property

        Public ReadOnly Property BusinessObjectGroupInfos() As BusinessObjectGroupInfos
            <System.Diagnostics.DebuggerStepThrough()> Get
                Return m_BusinessObjectGroupInfos
            End Get
        End Property

        Public ReadOnly Property StorageGroupInfos() As StorageGroupInfos
            <System.Diagnostics.DebuggerStepThrough()> Get
                Return m_StorageGroupInfos
            End Get
        End Property

        ''' <summary>
        ''' Throws for an unknown name instead of returning an empty structure.
        ''' </summary>
        Public Function GetTableInfo(ByVal Name As String) As DatabaseTableInfo
            If Not m_TableNames.ContainsKey(Name.ToLower(System.Globalization.CultureInfo.InvariantCulture)) Then
                Throw New Exception("table '" & Name & "' does not exist")
            Else
                Return m_TableInfos(m_TableNames.Item(Name.ToLower(System.Globalization.CultureInfo.InvariantCulture)))
            End If
        End Function

        Public Function TableExists(ByVal Name As String) As Boolean
            Return m_TableNames.ContainsKey(Name.ToLower(System.Globalization.CultureInfo.InvariantCulture))
        End Function

        ''' <summary>
        ''' An unknown prefix yields no table name. The Catch returns "" for failures such as a
        ''' Nothing prefix.
        ''' </summary>
        Public Function GetTableFromPrefix(ByVal Prefix As String) As String
            Try
                Return m_PrefixToTable.Item(Prefix.ToLower(System.Globalization.CultureInfo.InvariantCulture))
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Maps the text before the first underscore back to a table through the prefix map, then
        ''' collects every business object whose semicolon-separated Tables list names that table.
        ''' For example, "Cust_Name" uses the prefix "Cust_".
        ''' </summary>
        Public Function GetBusinessObjectsByFieldName(ByVal Fieldname As String) As BusinessObjectInfo()
            Dim Count As Integer
            Dim Values() As String = Split(Fieldname, "_")
            ' Sized for the worst case of every business object matching, then trimmed at the end.
            Dim BusinessObjectInfos(Me.BusinessObjectInfos.Count - 1) As BusinessObjectInfo

            If Values.Length > 0 Then
                Dim Tablename As String

                Tablename = GetTableFromPrefix(Values(0) & "_")
                If Tablename <> "" Then
                    Tablename = Tablename.ToLower(System.Globalization.CultureInfo.InvariantCulture)
                    Dim tables() As String
                    For Each BusinessObjectInfo As BusinessObjectInfo In Me.BusinessObjectInfos
                        ' The loop stops at the first empty entry in the collection.
                        If BusinessObjectInfo Is Nothing Then Exit For
                        tables = Split(BusinessObjectInfo.Tables, ";")
                        For i As Integer = 0 To tables.GetUpperBound(0)
                            If tables(i).ToLower(System.Globalization.CultureInfo.InvariantCulture) = Tablename Then
                                BusinessObjectInfos(Count) = BusinessObjectInfo
                                Count = Count + 1
                            End If
                        Next
                    Next
                End If
            End If
            ' With no match Count is 0, and ReDim Preserve (-1) returns an empty array.
            ReDim Preserve BusinessObjectInfos(Count - 1)
            Return BusinessObjectInfos
        End Function

        Public Function GetTableNames() As String()
            ' An empty m_TableInfos has upper bound -1, which gives an empty result.
            Dim TableNames(m_TableInfos.GetUpperBound(0)) As String
            For i As Integer = 0 To m_TableInfos.GetUpperBound(0)
                TableNames(i) = m_TableInfos(i).Name
            Next
            Return TableNames
        End Function

        ''' <summary>
        ''' Results are cached per lowercased table name until OnBORemoving clears them.
        ''' </summary>
        Friend Function GetBOFromTable(ByVal TableName As String) As Long()
            If m_TableToBO.ContainsKey(TableName.ToLower(System.Globalization.CultureInfo.InvariantCulture)) Then
                Return m_TableToBO.Item(TableName.ToLower(System.Globalization.CultureInfo.InvariantCulture))
            End If
            Dim Count As Integer
            Dim BO(10) As Long
            ' Semicolons around both the search name and each Tables list make only whole names
            ' match. For example, ";cust;" is found in ";a;cust;b;" but not in ";customer;".
            Dim SearchString As String = (";" & TableName & ";").ToLower(System.Globalization.CultureInfo.InvariantCulture)
            Dim i As Integer
            For i = 0 To Me.BusinessObjectInfos.Count - 1
                If InStr((";" & Me.BusinessObjectInfos.GetItem(i).Tables & ";").ToLower(System.Globalization.CultureInfo.InvariantCulture), SearchString) > 0 Then
                    ' The buffer starts with 11 slots and grows by 10 whenever Count reaches past
                    ' its upper bound.
                    If BO.GetUpperBound(0) < Count Then
                        ReDim Preserve BO(BO.GetUpperBound(0) + 10)
                    End If
                    BO(Count) = Me.BusinessObjectInfos.GetItem(i).ID
                    Count = Count + 1
                End If
            Next
            ReDim Preserve BO(Count - 1)
            ' An exception from Add, such as a key already present, is ignored, and the newly
            ' built array is still returned.
            Try
                m_TableToBO.Add(TableName.ToLower(System.Globalization.CultureInfo.InvariantCulture), BO)
            Catch
            End Try
            Return BO
        End Function

        ''' <summary>
        ''' Clears the cached business object lists for every table the removed object uses, so the
        ''' next GetBOFromTable call rebuilds them.
        ''' </summary>
        Friend Sub OnBORemoving(ByVal boi As BusinessObjectInfo)
            If boi.Tables <> "" Then
                Dim Tables() As String = Split(boi.Tables, ";")
                For Each Table As String In Tables
                    m_TableToBO.Remove(Table.ToLower(System.Globalization.CultureInfo.InvariantCulture))
                Next
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Holds one table found through its key column: its schema name and the column prefix taken
    ''' from that key.
    ''' </summary>
    Public Structure DatabaseTableInfo
        Implements IComparable

        Public Name As String
        Public Prefix As String

        ''' <summary>
        ''' Compares by Name against either a string or another DatabaseTableInfo, using the default
        ''' culture-sensitive, case-sensitive String.Compare. Any other type fails the DirectCast,
        ''' and its message is rethrown as a plain Exception.
        ''' </summary>
        Public Function CompareTo(ByVal Value As Object) As Integer Implements System.IComparable.CompareTo
            If TypeOf Value Is String Then
                Return String.Compare(Name, Value.ToString)
            Else
                Try
                    Return String.Compare(Name, DirectCast(Value, DatabaseTableInfo).Name)
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            End If
        End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            ' Two values are equal when their names compare as equal, which also lets a
            ' DatabaseTableInfo equal a plain string holding its name.
            Return CompareTo(obj) = 0
        End Function

        Public ReadOnly Property IDColumn() As String
            Get
                ' Appends "ID" to the prefix, so "Cust_" gives "Cust_ID".
                Return Prefix & "ID"
            End Get
        End Property

        Public ReadOnly Property BOIDColumn() As String
            Get
                ' Appends "BOID" to the prefix, so "Cust_" gives "Cust_BOID".
                Return Prefix & "BOID"
            End Get
        End Property

    End Structure
End Namespace
