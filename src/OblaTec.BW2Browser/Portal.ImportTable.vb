Imports System.Data.SqlClient
Imports OblaTec.BW2Global
Imports System.IO
Imports System.Threading
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.FBTAImporters
Imports System.Net.Http
Imports System.Collections.Specialized
Imports Nortavex.Shared
Imports NCrontab
Imports OblaTec.BW2Browser.FBTATypes
Imports Newtonsoft.Json
Imports System.Web.HttpUtility

Partial Public Class Portal
    Implements IDisposable

    ''' <summary>
    ''' Reads one exported table from br and adds the matching INSERT, UPDATE and DELETE statements
    ''' to dbs, together with tbw2Items, tbw2Mutations and cache-update rows. Items are matched
    ''' across databases by Item_Guid, never by numeric ID. Source Item_IDs are mapped to guids
    ''' through the lookup table, and guids to local Item_IDs through tbw2Items. The optional
    ''' ItemTranslatorInfo can give incoming items new guids, and then references to them are
    ''' resolved later. Two values stored in dbs are shared with other ImportTable calls on the same
    ''' script: ImportResolveGuidHT and ImportResolveLater.
    ''' </summary>
    Public Sub ImportTable(ByVal br As BinaryReader, ByVal dbs As DBScript, ByVal DeleteLocalData As Boolean, ByVal boi As BusinessObjectInfo, Optional ByVal ImportOptionalData As Boolean = False, Optional ByVal OverrideImportStyle As BusinessObjectInfo.ExportDataStyle = BusinessObjectInfo.ExportDataStyle.None, Optional ItemTranslatorInfo As ItemTranslatorInfo = Nothing)
        Dim Strings As Hashtable
        Dim ItemID As String
        Dim ItemBOID As String
        Dim ID As Long

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer

        'Number of the Mutation_Type
        Dim m_MutationType As String

        'Comma separated names of the tables that hold the item data
        Dim m_TableNames As String

        'SQL that selects the local items of these tables
        Dim m_SelectSQL As String

        'Per table the column that references the Item_ID
        Dim m_ReferenceColumn As String

        'Per table the column that holds the Item_BOID
        Dim m_ResolveList As String

        'Columns holding item ids that need to be resolved
        Dim m_ResolveColumns As String

        Dim Version As Integer

        'Get version of import/export
        Version = br.ReadInt32()  'Version
        ' The stream layout is fixed: an Int32 version, five strings, the data table, the lookup
        ' table, the ignore pairs and, from version 3 on, the replace pairs. Any version above 3
        ' is rejected before anything else is read.
        If Version > 3 Then
            Throw New BW2SecurityException("Version not yet supported")
        End If

        ' These five strings are comma-separated lists that line up by position. Entry k of each
        ' list describes the same target table.
        m_TableNames = br.ReadString()
        m_SelectSQL = br.ReadString()
        m_ReferenceColumn = br.ReadString()
        m_ResolveList = br.ReadString()
        m_ResolveColumns = br.ReadString()

        ' oTable holds the incoming item rows. oTableL is a lookup whose column 0 is the source
        ' Item_ID and whose column 1 is that item's Item_Guid.
        Dim oTable As BW2Browser.Tools.Table
        Dim oTableL As BW2Browser.Tools.Table

        oTable = New BW2Browser.Tools.Table
        oTableL = New BW2Browser.Tools.Table

        ' Case-insensitive map from column name to the name of the table the column is written to.
        ' The insert and update loops compare its value with each target table to decide which
        ' columns go into that table's statement. The value is also passed into each
        ' ResolveStruct.
        Dim IgnoreStrings As Hashtable = CollectionsUtil.CreateCaseInsensitiveHashtable
        ' Set to False only by ImportWithoutOverride. Existing items are then left untouched and
        ' only new items are inserted.
        Dim oUpdateLocalData As Boolean = True
        ' Keys are the guids of items that have a local override in this database. The import
        ' never deletes or rewrites these items, and it does not translate their reference
        ' columns.
        Dim ItemsToOverride As New Hashtable

        Try
            'Create new table of data 
            oTable.CreateFromBinaryReader(br)
            oTableL.CreateFromBinaryReader(br)


            ' The count is stored minus one so that the loop can run from 0. A count of 0 gives an
            ' upper bound of -1, and the loop body does not run.
            Dim IgnoreStringCount As Integer = br.ReadInt32 - 1
            For i = 0 To IgnoreStringCount
                Dim tn As String
                Dim cn As String
                tn = br.ReadString
                cn = br.ReadString
                IgnoreStrings(tn) = cn
            Next

            ' Replacement strings exist only from version 3 on. For older streams Strings stays
            ' Nothing when it is passed to ReplaceSQL.
            If Version > 2 Then
                'Create replace hashtable
                Strings = CollectionsUtil.CreateCaseInsensitiveHashtable
                Dim StringCount As Integer = br.ReadInt32
                For i = 1 To StringCount
                    Dim tn As String
                    Dim cn As String
                    tn = br.ReadString
                    cn = br.ReadString
                    Strings(tn) = cn
                Next
            End If
            ' The selection SQL comes from the stream, so its placeholders are replaced with the
            ' local values before it is run against this database.
            m_SelectSQL = Application.StartItem.ReplaceSQL(m_SelectSQL, True, Strings, False)

            If Not boi Is Nothing Then
                ' Collects the override guids for this business object so that later steps can
                ' skip those items.
                Dim ovt As BW2Browser.Tools.Table = OverrideCache.GetOverriddenItemGuids(boi)
                Dim oc As Integer
                For oc = 0 To ovt.RowCount - 1
                    ItemsToOverride.Item(CType(ovt.GetValue(oc, 0), String)) = True
                Next
                ' The import style from the caller takes precedence over the business object's own
                ' style. When boi is Nothing, the caller's DeleteLocalData is used unchanged and
                ' updates stay enabled.
                If OverrideImportStyle = BusinessObjectInfo.ExportDataStyle.None Then
                    OverrideImportStyle = boi.m_ExportDataStyle
                End If
                ' Each style sets DeleteLocalData and oUpdateLocalData. None and OptionalImport
                ' stop the import here unless ImportOptionalData was requested, and then no
                ' statements are added at all.
                Select Case OverrideImportStyle
                    Case BusinessObjectInfo.ExportDataStyle.Synchronize
                        DeleteLocalData = True
                    Case BusinessObjectInfo.ExportDataStyle.SynchronizeNoLocalDelete
                        DeleteLocalData = False
                    Case BusinessObjectInfo.ExportDataStyle.ImportWithoutOverride
                        DeleteLocalData = False
                        oUpdateLocalData = False
                    Case BusinessObjectInfo.ExportDataStyle.None
                        DeleteLocalData = False
                        If Not ImportOptionalData Then Exit Sub
                    Case BusinessObjectInfo.ExportDataStyle.OptionalImport
                        DeleteLocalData = False
                        If Not ImportOptionalData Then Exit Sub
                End Select
            End If

            '----- Populate r, t, v, w -----

            Dim r As New Hashtable
            ' Maps an item guid to its existing local Item_ID. It is filled once from tbw2Items,
            ' using the guids in w.
            Dim s As New Hashtable
            Dim t As New Hashtable 'Contains also new guids
            ' Maps an incoming item guid to its row index in oTable. A guid found here is part of
            ' this same import.
            Dim v As New Hashtable
            ' Holds single-quoted guids used as the IN list of the tbw2Items query. With zero
            ' lookup rows the array is empty, and that query is skipped.
            Dim w(oTableL.RowCount - 1) As String

            ' Column index of Item_Guid in the incoming rows. The translator branch rewrites
            ' values in this column in place.
            Dim iItem_Guid As Integer = oTable.Columns.Column("Item_Guid").Index

            If ItemTranslatorInfo Is Nothing Then
                For i = 0 To oTableL.RowCount - 1
                    ' r maps a source Item_ID (as Long) to its guid. Every reference column in
                    ' oTable is translated through this map.
                    r(CType(oTableL.GetValue(i, 0), Long)) = CType(oTableL.GetValue(i, 1), String)
                    t(CType(oTableL.GetValue(i, 1), String)) = i
                    w(i) = "'" & CType(oTableL.GetValue(i, 1), String) & "'"
                Next

                For i = 0 To oTable.RowCount - 1
                    v(oTable.GetValue(i, iItem_Guid)) = i
                Next
            Else
                ' With a translator, r is seeded by swapping key and value of ResolveGuidToID.
                For Each m As DictionaryEntry In ItemTranslatorInfo.ResolveGuidToID
                    r(m.Value) = m.Key
                Next

                'Populate r (1) and t (2)
                i = 0
                ' The array is sized for the largest case: every replaced guid plus every lookup
                ' row. Guids that get a new guid are skipped, and lookup guids already in t are
                ' skipped as well. For example, 3 replace entries with 1 new guid, plus 4 lookup
                ' rows with 1 duplicate, fill 2 + 3 = 5 of the 7 slots.
                ReDim w(ItemTranslatorInfo.ReplaceIDByGuid.Count + oTableL.RowCount - 1)
                For Each m As DictionaryEntry In ItemTranslatorInfo.ReplaceIDByGuid
                    If Not ItemTranslatorInfo.ReplaceIDByNewGuid.ContainsKey(m.Key) Then
                        t(CType(m.Value, String)) = i
                        w(i) = "'" & CType(m.Value, String) & "'"
                        i = i + 1
                    End If
                Next

                For j = 0 To oTableL.RowCount - 1
                    Dim oItem_Guid As String = CType(oTableL.GetValue(j, 1), String)
                    If Not t.ContainsKey(oItem_Guid) Then
                        t(oItem_Guid) = i
                        w(i) = "'" & oItem_Guid & "'"
                        i = i + 1
                    End If
                Next

                ' Trims w to the slots actually filled. In the example above it shrinks from 7 to
                ' 5. If nothing was filled, w becomes empty.
                ReDim Preserve w(i - 1)

                'Populate r (2) and other arrays
                'Changing r for changing guids
                For i = 0 To oTable.RowCount - 1
                    Dim oItem_ID As Long = CType(oTable.GetValue(i, "Item_ID"), Long)
                    ' Rows whose source ID has a replacement guid take that guid as their
                    ' Item_Guid. r is pointed at the new guid so that references to the old ID
                    ' follow it, and v is keyed by the new guid.
                    If ItemTranslatorInfo.ReplaceIDByGuid.ContainsKey(oItem_ID) Then
                        Dim Item_Guid As String = CType(ItemTranslatorInfo.ReplaceIDByGuid(oItem_ID), String)
                        v(Item_Guid) = i
                        oTable.SetValue(i, iItem_Guid, Item_Guid)
                        r(oItem_ID) = Item_Guid
                    Else
                        v(oTable.GetValue(i, iItem_Guid)) = i
                    End If
                Next
            End If


            '----- End updating r, t, v, w -----


            '-----Populate s once-----

            Dim ItemBOIDHT As New Hashtable
            ' ItemIDHT maps a local Item_ID back to its guid, and ItemBOIDHT maps it to the
            ' current local Item_BOID. They are used later for comparing references and detecting
            ' a BOID change.
            Dim ItemIDHT As New Hashtable
            If w.Length > 0 Then
                ' The quoted guids in w supply the IN list for the [{ARRAY}] placeholder. Only
                ' items already present locally come back, so a guid missing from s means the item
                ' is new here.
                Dim oItems As BW2Browser.Tools.Table = GetTableIn("SELECT Item_ID, Item_Guid, Item_BOID FROM tbw2Items WHERE Item_Guid IN ([{ARRAY}])", w)
                For i = 0 To oItems.RowCount - 1
                    s(CType(oItems.GetValue(i, 1), String)) = CType(oItems.GetValue(i, 0), Long)
                    ItemIDHT(CType(oItems.GetValue(i, 0), Long)) = CType(oItems.GetValue(i, 1), String)
                    ItemBOIDHT(CType(oItems.GetValue(i, 0), Long)) = CType(oItems.GetValue(i, 2), Long)
                Next
                If Not oItems Is Nothing Then
                    oItems.Clear()
                End If
                oItems = Nothing
            End If

            '-----End populate s once-----


            Dim ItemDeleteL As New ArrayList
            ' ItemLookup marks oTable row indexes whose item must be inserted. ItemUpdate marks
            ' rows whose item already exists.
            Dim ItemLookup As New Hashtable
            Dim ItemUpdate As New Hashtable

            'All local items of the tables
            Dim ItemTable As BW2Browser.Tools.Table

            ' Every local row covered by this export. It is the source for deletion candidates and
            ' for the before-image used when deciding whether an update is needed.
            ItemTable = GetTable(m_SelectSQL)

            ' A local item is deleted only if its guid is absent from the incoming guids in t and
            ' it has no local override. Row indexes of ItemTable are stored, not IDs. An exception
            ' is only traced, so the list may be partial.
            If DeleteLocalData Then
                Try
                    For i = 0 To ItemTable.RowCount - 1
                        Dim itemguidL As String = CType(ItemTable.GetValue(i, "Item_Guid"), String)
                        If Not t.ContainsKey(itemguidL) Then
                            If Not ItemsToOverride.ContainsKey(itemguidL) Then
                                ItemDeleteL.Add(i)
                            End If
                        End If
                    Next
                Catch ex As Exception
                    Trace.BW2Trace(ex, Me)
                End Try
            End If

            Dim iTableNames() As String = Split(m_TableNames, ",")
            Dim iReferenceColumn() As String = Split(m_ReferenceColumn, ",")
            Dim iResolveList() As String = Split(m_ResolveList, ",")

            ' Columns listed here are not translated as item references and are not compared when
            ' deciding about an update. DefaultColumns are also left out of UPDATE statements, but
            ' they are still written by INSERT.
            Dim DoNotInterpretHT As Hashtable = CollectionsUtil.CreateCaseInsensitiveHashtable
            Dim DefaultColumns As Hashtable = CollectionsUtil.CreateCaseInsensitiveHashtable
            DefaultColumns("RoleGroup_LicenseNumber") = True
            For Each DE As DictionaryEntry In DefaultColumns
                DoNotInterpretHT(DE.Key) = DE.Value
            Next

            ' The per-table reference and BOID columns are written explicitly in each statement,
            ' so they are kept out of value translation.
            For i = 0 To iReferenceColumn.GetUpperBound(0)
                DoNotInterpretHT(iReferenceColumn(i)) = True
            Next

            For i = 0 To iResolveList.GetUpperBound(0)
                DoNotInterpretHT(iResolveList(i)) = True
            Next

            'Don't do string operations for primary key columns
            For i = 0 To ItemTable.Columns.Count - 1
                If ConfigurationInfo.IsDBManagedColumn(ItemTable.Columns.Column(i).Name) Then
                    DoNotInterpretHT(ItemTable.Columns.Column(i).Name) = True
                End If
            Next

            'Used to resolve data
            Dim ImportResolveGuidHT As Hashtable
            ' This map lives in dbs so that later ImportTable calls on the same script can see it.
            ' It maps an item guid to its local Item_ID, or to a result-set placeholder for an
            ' item inserted earlier in the script.
            ImportResolveGuidHT = DirectCast(dbs.Item("ImportResolveGuidHT"), Hashtable)
            If ImportResolveGuidHT Is Nothing Then
                ImportResolveGuidHT = New Hashtable
                dbs.Item("ImportResolveGuidHT") = ImportResolveGuidHT
            End If

            ' Also shared through dbs. It collects references to items that are not part of this
            ' table's rows and are not local yet, so that they can be resolved once other imports
            ' have queued them.
            Dim ImportResolveLater As ArrayList = CType(dbs.Item("ImportResolveLater"), ArrayList)
            If ImportResolveLater Is Nothing Then
                ImportResolveLater = New ArrayList
                dbs.Item("ImportResolveLater") = ImportResolveLater
            End If

            ' Holds references to items that are in this same import but have no local ID yet.
            ' They are resolved at the end of this call.
            Dim ResolveL As New ArrayList

            'Build a HT with columnames that need to be sql-ed
            Dim ColumnNames() As String = Split(m_ResolveColumns, ",")
            ' Indexed by (position in ColumnNames, row). An entry is True when a reference ID had
            ' no guid in r, and the insert then writes NULL instead of an ID.
            Dim SqlMatrix(ColumnNames.GetUpperBound(0), oTable.RowCount - 1) As Boolean
            'Iterate through item_guids and determines if guid belongs to a local override
            Dim ItemIsLocal(oTable.RowCount - 1) As Boolean

            'SQL columns
            Dim Columns(oTable.Columns.Count - 1) As Integer
            Dim ColumnsHT As Hashtable = CollectionsUtil.CreateCaseInsensitiveHashtable

            For j = 0 To Columns.GetUpperBound(0)
                Columns(j) = -1
            Next

            For j = 0 To ColumnNames.GetUpperBound(0)
                Columns(oTable.Columns.Column(ColumnNames(j)).Index) = j
                ColumnsHT(ColumnNames(j)) = j
            Next

            'Physical translation of ids
            Dim oTableID As Table

            ' The update comparison reads this copy as holding the incoming, untranslated IDs. It
            ' maps them through r to guids, while oTable itself is rewritten to local IDs below.
            oTableID = oTable.Clone

            'Translate ID columns to item_id 
            If ColumnNames.Length > 0 Then
                ' All inserts, updates, deletes and resolves sit inside this check. With an empty
                ' resolve-column list, the call only reads the stream and queries, and adds
                ' nothing to dbs.
                If Not m_ResolveColumns = "" Then

                    'Check which items have local overrides in target DB
                    Dim Item_Guid As Integer = oTable.Columns.Column("Item_Guid").Index
                    For i = 0 To oTable.RowCount - 1
                        ItemIsLocal(i) = ItemsToOverride.ContainsKey(CType(oTable.GetValue(i, Item_Guid), String))
                    Next

                    For j = 0 To ColumnNames.GetUpperBound(0)
                        Dim ml As Integer = oTable.Columns.Column(ColumnNames(j)).Index
                        ' The item's own ID is translated as follows: source ID to guid through r,
                        ' then guid to local ID through s. For example, source 17 gives
                        ' r(17)="g1", and s("g1")=502 stores 502 and marks the row as an update.
                        ' If s has no entry, 0 is stored and the row is marked for insert. Here
                        ' ItemBOID holds a guid.
                        If ColumnNames(j) = "Item_ID" Then
                            For i = 0 To oTable.RowCount - 1
                                ID = CType(oTable.GetValue(i, ml), Long)
                                ItemBOID = CType(r(ID), String)

                                If Not ItemBOID Is Nothing AndAlso s.ContainsKey(ItemBOID) Then
                                    ID = CType(s(ItemBOID), Long)
                                    ItemUpdate(i) = 1
                                Else
                                    ID = 0
                                    ItemLookup(i) = 1	 'Store that this is not yet there
                                End If
                                oTable.SetValue(i, ml, ID)
                            Next
                        ElseIf Not DoNotInterpretHT.ContainsKey(ColumnNames(j)) Then
                            For i = 0 To oTable.RowCount - 1
                                If Not ItemIsLocal(i) Then
                                    'Find IDs
                                    ID = CType(oTable.GetValue(i, ml), Long)
                                    ' A reference to an item the translator remaps is not written
                                    ' now. It is queued in ImportResolveLater under the recorded
                                    ' placeholder, or under the guid itself if none is recorded.
                                    ' The cell in oTable keeps its source value.
                                    If Not ItemTranslatorInfo Is Nothing AndAlso ItemTranslatorInfo.ReplaceIDByGuid.ContainsKey(ID) Then
                                        Dim ItemGuid As String = CType(ItemTranslatorInfo.ReplaceIDByGuid(ID), String)
                                        Dim ResolveID As String = DirectCast(ImportResolveGuidHT(ItemGuid), String)
                                        If ResolveID = "" Then
                                            ResolveID = ItemGuid
                                        End If
                                        Dim ResolveS As New OblaTec.BW2Browser.BusinessObjects.ResolveStruct(ResolveID, CType(oTable.GetValue(i, iItem_Guid), String), ColumnNames(j), CType(IgnoreStrings(ColumnNames(j)), String))
                                        ImportResolveLater.Add(ResolveS)
                                    Else
                                        ItemBOID = CType(r(ID), String)
                                        If ItemBOID <> "" Then
                                            ' Converting a missing s entry with CType gives 0. A
                                            ' target that is not local yet goes to ResolveL if it
                                            ' is among this import's rows (v). Otherwise it is
                                            ' queued globally under its translated guid. In both
                                            ' cases the cell becomes 0.
                                            ID = CType(s(ItemBOID), Long)
                                            If ID = 0 Then
                                                If v.ContainsKey(ItemBOID) Then
                                                    Dim ResolveS As New OblaTec.BW2Browser.BusinessObjects.ResolveStruct(ItemBOID, CType(oTable.GetValue(i, iItem_Guid), String), ColumnNames(j), CType(IgnoreStrings(ColumnNames(j)), String))
                                                    ResolveL.Add(ResolveS)
                                                Else
                                                    Dim TranslateGuid As String = DirectCast(ImportResolveGuidHT(ItemBOID), String)
                                                    If TranslateGuid = "" Then TranslateGuid = ItemBOID
                                                    Dim ResolveS As New OblaTec.BW2Browser.BusinessObjects.ResolveStruct(TranslateGuid, CType(oTable.GetValue(i, iItem_Guid), String), ColumnNames(j), CType(IgnoreStrings(ColumnNames(j)), String))
                                                    ImportResolveLater.Add(ResolveS)
                                                End If
                                            End If
                                        Else
                                            ' A source ID with no guid in the lookup cannot be
                                            ' mapped. It is flagged so that the insert writes
                                            ' NULL, and the stored value becomes 0.
                                            SqlMatrix(j, i) = True
                                            ID = 0
                                        End If
                                        oTable.SetValue(i, ml, ID)
                                    End If
                                End If
                            Next
                        End If
                    Next

                    ' Since this stays False, each existing row is compared column by column
                    ' before an update is queued.
                    Dim UpdateLocalDataExists As Boolean = False

                    For i = 0 To oTable.RowCount - 1
                        Dim reload As Boolean = True
                        Dim ItemGuid As String = CType(oTable.GetValue(i, "Item_Guid"), String)
                        ' Overridden items get no insert, update or mutation rows.
                        If ItemsToOverride.ContainsKey(ItemGuid) Then
                            'do nothing
                        Else
                            ItemBOID = CType(oTable.GetValue(i, "Item_BOID"), String)
                            If ItemLookup.ContainsKey(i) Then
                                ' Each queued item raises the script timeout by 1000 and
                                ' increments the shared counter that matches the action.
                                dbs.IntegerItem("ImportItemsInserted") = dbs.IntegerItem("ImportItemsInserted") + 1
                                dbs.Timeout += 1000
                                m_MutationType = "0"

                                ' The new tbw2Items row is created first. Its identity is captured
                                ' as a named result set, so that the detail rows and other imports
                                ' can refer to it before the script runs.
                                dbs.AddSQL("INSERT INTO tbw2Items (Item_Guid, Item_BOID, Item_Creation_Session_ID, Item_Mutation_Session_ID ) VALUES ('" & ItemGuid & "', " & ItemBOID & ", " & SessionID & ", " & SessionID & ")")
                                dbs.AddSelect("Import_" & ItemGuid & "_Items", DBHelper.SelectLastIdentity("tbw2Items", "Item_ID", ""))

                                ' ItemID becomes a placeholder string rather than a number. Every
                                ' statement that uses it for this item depends on the result set
                                ' selected just before.
                                ItemID = "[{ResultSet.Import_" & ItemGuid & "_Items.Item_ID}]"

                                ImportResolveGuidHT.Item(ItemGuid) = ItemID

                                dbs.Item("BW2ItemSaveGuid." & ItemGuid) = "Import_" & ItemGuid

                                For k = 0 To iTableNames.GetUpperBound(0)
                                    Dim tableL As String = iTableNames(k).ToLower(System.Globalization.CultureInfo.InvariantCulture)

                                    ' Each detail insert starts with the reference column, set to
                                    ' the new item ID, and the BOID column, set to ItemBOID. Only
                                    ' columns that IgnoreStrings assigns to this table are then
                                    ' appended.
                                    Dim SQL As String = "INSERT INTO " & iTableNames(k) & " ( " & iReferenceColumn(k) & "," & iResolveList(k)
                                    Dim Params As String = " ) VALUES (" & ItemID & "," & ItemBOID
                                    Dim ParametersArray(oTable.Columns.Count - 1) As Object

                                    Dim ParameterPosition As Integer = 0
                                    For l As Integer = 0 To oTable.Columns.Count - 1
                                        Dim co As Column = oTable.Columns.Column(l)
                                        If String.Equals(CType(IgnoreStrings(co.m_Name), String), tableL, StringComparison.InvariantCultureIgnoreCase) Then
                                            If Not co.Name.StartsWith("Item_") Then
                                                If Not co.Name = iReferenceColumn(k) Then
                                                    If Not co.Name = iResolveList(k) Then
                                                        If Not ConfigurationInfo.IsDBManagedColumn(co.Name) Then
                                                            Select Case co.DataType
                                                                ' Strings are sent as numbered parameters in the
                                                                ' order they are appended. For example, two string
                                                                ' columns produce @1 and @2, and the parameter array
                                                                ' is trimmed to length 2.
                                                                Case DataTypeEnum.tString
                                                                    SQL = SQL & "," & co.Name
                                                                    ParametersArray(ParameterPosition) = CType(oTable.GetValue(i, l), String)
                                                                    ParameterPosition += 1
                                                                    Params = Params & ",@" & CType(ParameterPosition, String)
                                                                ' Values of this type are read as text. An empty
                                                                ' value becomes NULL, and any other value is inlined
                                                                ' in single quotes with embedded quotes doubled.
                                                                Case DataTypeEnum.tByteArray
                                                                    SQL = SQL & "," & co.Name
                                                                    If CType(oTable.GetValue(i, l), String) = "" Then
                                                                        Params = Params + "," & "NULL"
                                                                    Else
                                                                        Params = Params & ",'" & CType(oTable.GetValue(i, l), String).Replace("'", "''") & "'"
                                                                    End If

                                                                Case DataTypeEnum.tInteger
                                                                    SQL = SQL & "," & co.Name
                                                                    ' Integers are written as their absolute value, so
                                                                    ' -5 is stored as 5. Integer.MinValue would throw
                                                                    ' OverflowException, which the outer handler logs
                                                                    ' and rethrows.
                                                                    Params = Params & "," & CType(Math.Abs(CType(oTable.GetValue(i, l), Integer)), String)
                                                                Case DataTypeEnum.tByteArray
                                                                    Dim ImageL As Byte() = CType(oTable.GetValue(i, l), Byte())
                                                                    SQL = SQL & "," & co.Name
                                                                    If ImageL Is Nothing Then
                                                                        Params = Params + "," & "NULL"
                                                                    Else
                                                                        ParametersArray(ParameterPosition) = ImageL
                                                                        ParameterPosition += 1
                                                                        Params = Params & ",@" & CType(ParameterPosition, String)
                                                                    End If
                                                                Case DataTypeEnum.tLong, DataTypeEnum.tInteger
                                                                    'Lookup ID
                                                                    SQL = SQL & "," & co.Name
                                                                    ' For a reference column, a flagged cell becomes
                                                                    ' NULL. Otherwise the already translated local ID
                                                                    ' from oTable is written.
                                                                    Dim pl As Integer = Columns(l)
                                                                    If pl >= 0 Then
                                                                        If SqlMatrix(pl, i) Then
                                                                            Params = Params + "," & "NULL"
                                                                        Else
                                                                            Params = Params & "," & oTable.GetValueSQL(i, l, True) 'Converted Item_ID
                                                                        End If
                                                                    Else
                                                                        Params = Params & "," & oTable.GetValueSQL(i, l, True)
                                                                    End If
                                                                Case Else
                                                                    'Just value
                                                                    SQL = SQL & "," & co.Name
                                                                    Params = Params & "," & oTable.GetValueSQL(i, l, True)
                                                            End Select
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                        co = Nothing
                                    Next
                                    SQL = SQL & Params & ")"
                                    'Redimension this array to ParameterPosition-1
                                    ReDim Preserve ParametersArray(ParameterPosition - 1)
                                    dbs.AddSQL(SQL, ParametersArray)
                                Next
                            Else
                                'Item exists
                                If oUpdateLocalData Then 'Normal operations
                                    Dim _UpdateLocalData As Boolean = UpdateLocalDataExists
                                    If Not _UpdateLocalData Then
                                        Try
                                            ' Finds the local before-image by the item's local ID.
                                            ' If the row is missing, the update goes ahead. If the
                                            ' comparison throws, the error is logged and the row
                                            ' is not updated.
                                            Dim RowIndex As Integer = ItemTable.GetRowIndex(CType(s(ItemGuid), Long), "Item_ID")
                                            If RowIndex >= 0 Then
                                                For iItem As Integer = 0 To oTableID.Columns.Count - 1
                                                    Dim name As String = oTableID.Columns.Column(iItem).Name
                                                    If Not name.StartsWith("Item_") Then
                                                        If Not DoNotInterpretHT.ContainsKey(name) Then
                                                            If ItemTable.Columns(name) Then
                                                                Dim index As Integer = ItemTable.Columns.Column(name).Index
                                                                'Determine value
                                                                Dim SourceValue As String = ""
                                                                Dim DestValue As String = ""
                                                                ' Reference columns are compared by the guid of the
                                                                ' target item, not by the numeric ID, because the
                                                                ' same item has different IDs in source and target.
                                                                ' Other columns are compared by their SQL literal
                                                                ' text. The first difference is enough to trigger
                                                                ' the update.
                                                                If ColumnsHT.ContainsKey(name) Then
                                                                    DestValue = CType(r(CType(oTableID.GetValue(i, iItem), Long)), String)
                                                                    SourceValue = CType(ItemIDHT(CType(ItemTable.GetValue(RowIndex, index), Long)), String)
                                                                Else
                                                                    SourceValue = ItemTable.GetValueSQL(RowIndex, index, True)
                                                                    DestValue = oTableID.GetValueSQL(i, iItem, True)
                                                                End If
                                                                If SourceValue <> DestValue Then
                                                                    _UpdateLocalData = True
                                                                    Exit For
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                Next
                                            Else
                                                Trace.Log("Updating row not found: ToUpdate=" & CType(ItemUpdate(i), String) & ", ID=" & CType(CType(s(ItemGuid), Long), String) & ", BOID=" & ItemBOID, Nothing)
                                                _UpdateLocalData = True	  'If data is not present, update local data
                                            End If
                                        Catch ex As Exception
                                            Trace.Log(ex, "Updating row for " & ItemBOID, Me)
                                            _UpdateLocalData = False
                                        End Try
                                    End If
                                    If _UpdateLocalData Then
                                        dbs.IntegerItem("ImportItemsUpdated") = dbs.IntegerItem("ImportItemsUpdated") + 1
                                        dbs.Timeout += 1000
                                        m_MutationType = "1"
                                        ' ItemID is now the real local ID, translated into oTable
                                        ' earlier. It is recorded in the shared map so that later
                                        ' references in the script can resolve to it.
                                        ItemID = CType(oTable.GetValue(i, "Item_ID"), String)
                                        ImportResolveGuidHT.Item(ItemGuid) = ItemID

                                        For k = 0 To iTableNames.GetUpperBound(0)
                                            Dim tableL As String = iTableNames(k).ToLower(System.Globalization.CultureInfo.InvariantCulture)
                                            ' Each update always resets the BOID column. After
                                            ' that it sets only the columns assigned to this
                                            ' table, leaving out DefaultColumns so that their
                                            ' local values are kept.
                                            Dim SQL As String = "UPDATE " & iTableNames(k) & " SET " & iResolveList(k) & "=" & ItemBOID
                                            Dim Parameters As Object()
                                            ReDim Parameters(oTable.Columns.Count - 1)
                                            Dim UsedParameters As Integer = 0
                                            For l As Integer = 0 To oTable.Columns.Count - 1
                                                Dim Co As BW2Browser.Tools.Column = oTable.Columns.Column(l)
                                                If String.Equals(CType(IgnoreStrings(Co.m_Name), String), tableL, StringComparison.InvariantCultureIgnoreCase) Then
                                                    If Not Co.Name.StartsWith("Item_") Then
                                                        If Not Co.Name = iReferenceColumn(k) Then
                                                            If Not Co.Name = iResolveList(k) Then
                                                                If Not ConfigurationInfo.IsDBManagedColumn(Co.Name) Then
                                                                    If Not DefaultColumns.ContainsKey(Co.Name) Then
                                                                        Select Case Co.DataType
                                                                            Case DataTypeEnum.tString
                                                                                Parameters(UsedParameters) = CType(oTable.GetValue(i, l), String)
                                                                                UsedParameters += 1
                                                                                SQL = SQL & "," & Co.Name & "=@" & CType(UsedParameters, String)
                                                                            Case DataTypeEnum.tByteArray
                                                                                If CType(oTable.GetValue(i, l), String) = "" Then
                                                                                    SQL = SQL & "," & Co.Name & "=NULL"
                                                                                Else
                                                                                    SQL = SQL & "," & Co.Name & "='" & CType(oTable.GetValue(i, l), String).Replace("'", "''") & "'"
                                                                                End If
                                                                            Case DataTypeEnum.tByteArray
                                                                                Dim ImageL As Byte() = CType(oTable.GetValue(i, l), Byte())
                                                                                If ImageL Is Nothing Then
                                                                                    SQL = SQL & "," & Co.Name & "=NULL"
                                                                                Else
                                                                                    Parameters(UsedParameters) = ImageL
                                                                                    UsedParameters += 1
                                                                                    SQL = SQL & "," & Co.Name & "=@" & CType(UsedParameters, String)
                                                                                End If
                                                                            Case DataTypeEnum.tInteger
                                                                                SQL = SQL & "," & Co.Name & "=" & CType(Math.Abs(CType(oTable.GetValue(i, l), Integer)), String)
                                                                            Case Else
                                                                                Dim Value As String = oTable.GetValueSQL(i, l, True)
                                                                                ' A reference column whose value is still 0 after
                                                                                ' translation (unresolved) is written as NULL. For
                                                                                ' example, Parent_ID 0 becomes Parent_ID=NULL.
                                                                                If Co.Name.EndsWith("_ID") AndAlso Value = "0" Then
                                                                                    Value = "NULL"
                                                                                End If
                                                                                SQL = SQL & "," & Co.Name & "=" & Value
                                                                        End Select
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                                Co = Nothing
                                            Next
                                            SQL = SQL & " WHERE " & iReferenceColumn(k) & "=" & ItemID
                                            ' Trims the parameter array to the number of
                                            ' parameters actually used, which is empty when none
                                            ' were used.
                                            ReDim Preserve Parameters(UsedParameters - 1)
                                            dbs.AddSQL(SQL, Parameters)
                                        Next
                                        '-----Update the tbw2Items and tbw2Mutations table itself------
                                        If CType(ItemBOIDHT(CType(ItemID, Long)), Long) <> CType(ItemBOID, Long) Then
                                            dbs.AddSQL("UPDATE tbw2Items SET Item_BOID=" & ItemBOID & " WHERE Item_ID=" & ItemID)
                                            dbs.AddSQL("UPDATE tbw2Mutations SET Mutation_Item_BOID=" & ItemBOID & " WHERE Mutation_Item_ID=" & ItemID)
                                            Dim boiN As BusinessObjectInfo
                                            If CType(ItemBOIDHT(CType(ItemID, Long)), Long) <> 0 Then
                                                Try
                                                    Dim boiO As BusinessObjectInfo = ConfigurationInfo.BusinessObjectInfos(CType(ItemBOIDHT(CType(ItemID, Long)), Long))
                                                    If boiO.AllowServerEventsCreateUpdateDelete Then
                                                        PostServerEvent(dbs, ServerEventEnum.DeleteEvent, CType(ItemID, Long), boiO.ID, User.ID, Int64.MaxValue, "", "")
                                                    Else
                                                        PostLocalServerEvent(dbs, ServerEventEnum.DeleteEvent, CType(ItemID, Long), boiO.ID, User.ID, Int64.MaxValue, "", "")
                                                    End If
                                                    WriteMutation(dbs, ItemID, boiO.ID)
                                                Catch
                                                End Try
                                            End If
                                            boiN = ConfigurationInfo.BusinessObjectInfos(CType(ItemBOID, Long))
                                            If boiN.AllowServerEventsCreateUpdateDelete Then
                                                PostServerEvent(dbs, ServerEventEnum.CreateEvent, CType(ItemID, Long), boiN.ID, User.ID, Int64.MaxValue, "", "")
                                            Else
                                                PostLocalServerEvent(dbs, ServerEventEnum.CreateEvent, CType(ItemID, Long), boiN.ID, User.ID, Int64.MaxValue, "", "")
                                            End If
                                            WriteMutation(dbs, ItemID, boiN.ID)
                                        End If
                                    Else
                                        ' Identical data causes neither an update nor a mutation
                                        ' record.
                                        reload = False
                                    End If
                                Else	 'Only insert new
                                    ' With ImportWithoutOverride, existing items are left as they
                                    ' are.
                                    reload = False
                                End If
                            End If
                            If reload Then
                                ' Records the mutation for the insert (type 0) or update (type 1).
                                ' Its new identity then becomes the item's Item_Version, and a
                                ' cache update with the same type is queued.
                                dbs.AddSQL("INSERT INTO tbw2Mutations (Mutation_Item_ID,Mutation_Item_BOID,Mutation_Session_ID,Mutation_CacheRelated,Mutation_Type,Mutation_User_ID) VALUES (" & ItemID & "," & CType(oTable.GetValue(i, "Item_BOID"), String) & "," & SessionID & ",1," & m_MutationType & "," & User.ID & ")")
                                dbs.AddSelect("Mutations", DBHelper.SelectLastIdentity("tbw2Mutations", "Mutation_ID", ""))
                                dbs.AddSQL("UPDATE tbw2Items SET Item_Version=[{ResultSet.Mutations.Mutation_ID}],Item_MutationDate=GetDate(),Item_Mutation_Session_ID=" & SessionID & ",Item_Mutations=Item_Mutations+1 WHERE Item_ID=" & ItemID)
                                dbs.AddSQL("DELAYED INSERT INTO tbw2CacheUpdates (CacheUpdate_Item_ID, CacheUpdate_Item_BOID, CacheUpdate_MutationType) VALUES (" & ItemID & "," & CType(oTable.GetValue(i, "Item_BOID"), String) & ", " & m_MutationType & ")")
                            End If
                        End If
                    Next i

                    ' Deletions are queued only after all inserts and updates for this table have
                    ' been queued.
                    If DeleteLocalData Then

                        dbs.IntegerItem("ImportItemsDeleted") = dbs.IntegerItem("ImportItemsDeleted") + ItemDeleteL.Count

                        ' For each deleted item, the detail rows, the item and its whole mutation
                        ' history are removed. After that, a single type-2 mutation carrying the
                        ' guid is inserted, because the item row itself no longer exists.
                        For i = 0 To ItemDeleteL.Count - 1
                            dbs.Timeout += 1000
                            ItemID = CType(ItemTable.GetValue(CType(ItemDeleteL.Item(i), Integer), "Item_ID"), String)
                            ItemBOID = CType(ItemTable.GetValue(CType(ItemDeleteL.Item(i), Integer), "Item_BOID"), String)
                            Dim ItemGuid As String = CType(ItemTable.GetValue(CType(ItemDeleteL.Item(i), Integer), "Item_Guid"), String)
                            For k = 0 To iTableNames.GetUpperBound(0)
                                dbs.AddSQL("DELETE FROM " & iTableNames(k) & " WHERE " & iReferenceColumn(k) & " = " & ItemID)
                            Next k
                            dbs.AddSQL("DELETE FROM tbw2Items WHERE Item_ID = " & ItemID)
                            dbs.AddSQL("DELETE FROM tbw2Mutations WHERE Mutation_Item_ID = " & ItemID)
                            dbs.AddSQL("INSERT INTO tbw2Mutations (Mutation_Item_ID, Mutation_Item_BOID, Mutation_Session_ID, Mutation_CacheRelated, Mutation_Type, Mutation_Item_Guid, Mutation_User_ID ) VALUES (" & ItemID & "," & ItemBOID & "," & SessionID & ",1,2,'" & ItemGuid & "'," & User.ID & ")")
                            dbs.AddSQL("DELAYED INSERT INTO tbw2CacheUpdates (CacheUpdate_Item_ID, CacheUpdate_Item_BOID, CacheUpdate_MutationType) VALUES (" & ItemID & "," & ItemBOID & ", 2)")
                        Next i
                    End If

                    ' Resolves references between items of this same import once all of their
                    ' insert statements have been queued.
                    BusinessObjects.ResolveStruct.Resolve(Me, dbs, ResolveL)
                End If
            End If
        Catch ex As Exception
            ' The log records the effective import flags and the substituted select SQL. Throw
            ' with no argument rethrows the original exception with its stack trace intact.
            Trace.Log(ex, "UpdateLocalData: " & CType(oUpdateLocalData, String) & vbNewLine & "DeleteLocalData: " & DeleteLocalData & vbNewLine & "TableNames: " & m_TableNames & vbNewLine & "SQL Select: " & m_SelectSQL, Me)
            Throw
        End Try
    End Sub

End Class
