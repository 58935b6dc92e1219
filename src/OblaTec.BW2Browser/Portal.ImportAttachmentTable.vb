Imports OblaTec.BW2Global.Extensions
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Generic
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Extensions
Imports OblaTec.BW2Browser.Definitions
Imports OblaTec.BW2Global.Web
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Scripting
Imports OblaTec.BW2Global.Security
Imports OblaTec.BW2Global.Parsers
Imports OblaTec.BW2Browser.Extensions.TableExtensions
Imports OblaTec.BW2Browser.Infos
Imports System.Collections.Specialized
Imports System.Globalization

Partial Public Class Portal
    Implements IDisposable

    ''' <summary>
    ''' Imports one exported batch of attachment items from the binary stream by adding SQL
    ''' statements, selects and procedure calls to the script dbs rather than writing to the
    ''' database directly. It reads a header of SQL fragments, the item data table, a table mapping
    ''' exported item IDs to Guids, a column-to-table map and key/value override pairs. The business
    ''' object's export style then decides whether to skip the import, delete local items missing
    ''' from it, or leave existing items untouched. Exported IDs are turned into local ones by Guid:
    ''' rows with no local match get a new tbw2Items row whose ID is a result-set placeholder, and
    ''' rows with a match are updated in place. References that cannot be settled yet are queued,
    ''' either for the end of this call or, through the ImportResolveGuidHT and ImportResolveLater
    ''' entries kept on dbs, for later imports that share the same script. Stale local items are
    ''' deleted after that, and unreferenced file data rows are removed last.
    ''' </summary>
    Friend Sub ImportAttachmentTable(ByVal br As System.IO.BinaryReader, ByVal dbs As Database.DBScript, ByVal DeleteLocalData As Boolean, ByVal boi As BusinessObjectInfo, Optional ByVal ImportOptionalData As Boolean = False)
        Dim TToDelete As Tools.Table = Nothing
        Dim Newid As String = Nothing, sNewBObjIDField As String = Nothing
        ' The remaining reads assume the version 2 layout, so older streams are rejected before
        ' any other field is consumed.
        If br.ReadInt32() < 2 Then
            Throw New BW2SecurityException("Version no longer supported")
        End If
        ' These header strings hold, in order: a comma list of target tables, a select that
        ' returns the local items of this kind, two comma lists giving for each table the column
        ' that takes the item ID and the column that takes the BOID, and a comma list of the ID
        ' columns to remap.
        Dim SQLInsertTables As String = br.ReadString()
        Dim SQLSelect As String = br.ReadString()
        Dim SQLInsert As String = br.ReadString()
        Dim SQLInsertDestIDs As String = br.ReadString()
        Dim sIDColumns As String = br.ReadString()

        Dim i, j As Integer
        Dim sBOID, SQLTab As String

        ' tData holds one row per item with its Item_ fields, FileData_ fields and table columns.
        ' tAttachments maps the exporting side's Item_ID in column 0 to the item Guid in column 1.
        Dim tData As Tools.Table = New Tools.Table
        Dim tAttachments As Tools.Table = New Tools.Table

        ' Maps a data column name to the name of the table it is written to. Columns absent from
        ' this map are never written to any target table.
        Dim htTranslateColumns As Hashtable = CollectionsUtil.CreateCaseInsensitiveHashtable

        ' Becomes False only for the ImportWithoutOverride style. In that case existing local
        ' items are not changed.
        Dim ImportWithoverride As Boolean = True
        ' Holds the Guids of items flagged as overridden locally. These items are neither updated
        ' nor deleted by the import.
        Dim htOverriddenItemGuids As Hashtable = New Hashtable
        'Read Header - End

        'Read Tables
        tData.CreateFromBinaryReader(br)
        tAttachments.CreateFromBinaryReader(br)

        Dim ItemCnt As Integer = br.ReadInt32()
        For i = 0 To ItemCnt - 1
            Dim ColIn As String = br.ReadString()
            Dim ColOut As String = br.ReadString()
            ' Keys are case-insensitive, so a repeated column name keeps the last value read.
            htTranslateColumns.Item(ColIn) = ColOut
        Next

        Dim OptionalImportOverride As Hashtable = CollectionsUtil.CreateCaseInsensitiveHashtable

        Dim hFldCnt As Integer = br.ReadInt32()
        For i = 1 To hFldCnt
            Dim Key As String = br.ReadString()
            Dim Value As String = br.ReadString()
            OptionalImportOverride.Item(Key) = Value
        Next
        ' The received pairs are substituted into the select. The select is used only to find
        ' local deletion candidates.
        SQLSelect = Me.Application.StartItem.ReplaceSQL(SQLSelect, True, OptionalImportOverride, False)

        If Not boi Is Nothing Then
            'Process Export Certain items start
            Dim OverriddenItems As Tools.Table = GetTable("SELECT BusinessObjectSetting_Item_Guid FROM tbw2BusinessObjectSettings WHERE BusinessObjectSetting_BusinessObject_Guid='" + boi.GUID + "' AND BusinessObjectSetting_Overridden=1")
            ' Each value is only a marker; the lookups below only test whether a Guid is present.
            For i = 0 To OverriddenItems.RowCount - 1
                htOverriddenItemGuids.Item(CStr(OverriddenItems.GetValue(i, 0))) = True
            Next
            ' None jumps past everything, including the final FileData cleanup. Synchronize forces
            ' deletion of local items missing from the import. OptionalImport runs only when the
            ' caller passes ImportOptionalData.
            Select Case boi.m_ExportDataStyle
                Case BusinessObjectInfo.ExportDataStyle.None
                    GoTo SkipLabel
                Case BusinessObjectInfo.ExportDataStyle.Synchronize
                    DeleteLocalData = True
                Case BusinessObjectInfo.ExportDataStyle.SynchronizeNoLocalDelete
                    DeleteLocalData = False
                Case BusinessObjectInfo.ExportDataStyle.ImportWithoutOverride
                    DeleteLocalData = False
                    ImportWithoverride = False
                Case BusinessObjectInfo.ExportDataStyle.OptionalImport
                    DeleteLocalData = False
                    If Not ImportOptionalData Then
                        GoTo SkipLabel
                    End If
                Case Else
            End Select
        End If
        'Process Export Certain items end

        Dim htDataGuidToRowIDTranslation As New Hashtable
        ' Together with the map of data Guids to tData rows, these maps turn an exported ID into a
        ' local ID: exported ID to Guid, Guid to local Item_ID, and Guid to tAttachments row.
        Dim htGuidToItemIDTranslation As New Hashtable
        Dim htItemIDToGuidTranslation As New Hashtable
        Dim htItemGuidToIndexTranslation As New Hashtable

        ' Each entry is a quoted, escaped Guid for the IN list. With zero attachment rows the
        ' array is empty and the lookup below is skipped.
        Dim ItemGuidValues(tAttachments.RowCount - 1) As String
        For j = 0 To tAttachments.RowCount - 1
            htItemIDToGuidTranslation.Item(CLng(tAttachments.GetValue(j, 0))) = CStr(tAttachments.GetValue(j, 1))
            htItemGuidToIndexTranslation.Item(CStr(tAttachments.GetValue(j, 1))) = j
            ItemGuidValues(j) = "'" + Replace(CStr(tAttachments.GetValue(j, 1)), "'", "''") + "'"
        Next

        ' A Guid found in this map means the referenced item is imported in this same batch.
        Dim iGuidIDX As Integer = tData.Columns.Column("Item_Guid").Index
        For j = 0 To tData.RowCount - 1
            htDataGuidToRowIDTranslation.Item(tData.GetValue(j, iGuidIDX)) = j
        Next

        ' Maps a local Item_ID to the BOID it currently has locally. It is compared later with the
        ' incoming BOID to detect a change of business object.
        Dim htDestinationBOID As New Hashtable

        Dim AttachmentGuids As Tools.Table
        If ItemGuidValues.Length > 0 Then
            ' Only Guids that already exist locally are returned. A missing Guid later yields
            ' Nothing from the map, which CLng turns into 0.
            AttachmentGuids = GetTableIn("SELECT Item_ID, Item_Guid, Item_BOID FROM tbw2Items WHERE Item_Guid IN ([{ARRAY}])", ItemGuidValues)
            For j = 0 To AttachmentGuids.RowCount - 1
                htGuidToItemIDTranslation.Item(CStr(AttachmentGuids.GetValue(j, 1))) = CLng(AttachmentGuids.GetValue(j, 0))
                htDestinationBOID.Item(CLng(AttachmentGuids.GetValue(j, 0))) = CLng(AttachmentGuids.GetValue(j, 2))
            Next
        End If

        Dim OldItemGuidList As New ArrayList
        Dim htItemIDrequireUpdate As Hashtable = New Hashtable, htItemIDrequireUpdateMapped As Hashtable = New Hashtable
        If DeleteLocalData Then
            Try
                ' Replace swaps every asterisk in the select for the three columns the deletion
                ' step needs.
                TToDelete = GetTable(Replace(SQLSelect, "*", "Item_ID,Item_BOID,Item_Guid"))
                If TToDelete.RowCount > 0 Then
                    ' When the style is OptionalImport and local items exist, the method returns
                    ' here and also skips the final FileData cleanup.
                    If Not boi Is Nothing AndAlso boi.m_ExportDataStyle = BusinessObjectInfo.ExportDataStyle.OptionalImport Then
                        Return
                    End If
                End If
                ' Stores row indexes into TToDelete, not Guids, for local items that are neither
                ' in the incoming set nor overridden.
                For j = 0 To TToDelete.RowCount - 1
                    Dim Guid As String = CStr(TToDelete.GetValue(j, "Item_Guid"))
                    If Not htItemGuidToIndexTranslation.ContainsKey(Guid) AndAlso Not htOverriddenItemGuids.ContainsKey(Guid) Then
                        OldItemGuidList.Add(j)
                    End If
                Next
            Catch ex As Exception
                ' If the select fails, TToDelete stays Nothing and no deletion is queued for a
                ' missing list.
                Trace.BW2Trace(ex, Me)
            End Try
        End If
        ' The three lists are parallel: entry j of each describes one target table, so the ID
        ' lists need at least as many entries as the table list.
        Dim SQLTables() As String = Split(SQLInsertTables, ",")
        Dim SQLInsertSourceIDs() As String = Split(SQLInsert, ",")
        Dim SQLInsertDestinationIDs() As String = Split(SQLInsertDestIDs, ",")
        ' Marks columns whose values are set on the local side: every per-table ID and BOID
        ' column, plus DB-managed byte array columns. The ID loop below does not remap these.
        Dim htItemSrvSide As Hashtable = CollectionsUtil.CreateCaseInsensitiveHashtable
        For i = 0 To SQLInsertSourceIDs.GetUpperBound(0)
            htItemSrvSide.Item(SQLInsertSourceIDs(i)) = True
        Next
        For i = 0 To SQLInsertDestinationIDs.GetUpperBound(0)
            htItemSrvSide.Item(SQLInsertDestinationIDs(i)) = True
        Next
        If Not TToDelete Is Nothing Then
            For i = 0 To TToDelete.Columns.Count - 1
                If TToDelete.Columns.Column(i).DataType = DataTypeEnum.tByteArray Then
                    If ConfigurationInfo.IsDBManagedColumn(TToDelete.Columns.Column(i).Name) Then
                        htItemSrvSide.Item(TToDelete.Columns.Column(i).Name) = True
                    End If
                End If
            Next
        End If

        ' This table is stored on dbs so that every import call on the same script shares it. It
        ' maps a Guid to a local ID, or to the placeholder of an item inserted earlier in the
        ' script.
        Dim htItemIDResolveGuidtoID As Hashtable = CType(dbs("ImportResolveGuidHT"), Hashtable)
        If htItemIDResolveGuidtoID Is Nothing Then
            htItemIDResolveGuidtoID = New Hashtable
            dbs("ImportResolveGuidHT") = htItemIDResolveGuidtoID
        End If
        ' Holds references to items that are neither in this batch nor present locally. It is kept
        ' on dbs so that a later import call can resolve them.
        Dim alResolveLaterGuids As ArrayList = CType(dbs("ImportResolveLater"), ArrayList)
        If alResolveLaterGuids Is Nothing Then
            alResolveLaterGuids = New ArrayList
            dbs("ImportResolveLater") = alResolveLaterGuids
        End If
        ' Holds references between rows of this batch. They are handed over for resolving at the
        ' end of this call.
        Dim alImportResolveStructs As New ArrayList

        Dim ISS() As String = Split(sIDColumns, ",")

        'Read Item Data - Start

        Dim replaceowner(ISS.GetUpperBound(0), tData.RowCount - 1) As Boolean

        ' Maps a tData column index to the column's position in ISS, or to -1 for columns that are
        ' not remapped. replaceowner(position, row) is set when that reference points at an item
        ' absent from the export.
        Dim iDestinationIDXToSourceIDX(tData.Columns.Count - 1) As Integer
        For j = 0 To iDestinationIDXToSourceIDX.GetUpperBound(0)
            iDestinationIDXToSourceIDX(j) = -1
        Next

        For j = 0 To ISS.GetUpperBound(0)
            iDestinationIDXToSourceIDX(tData.Columns.Column(ISS(j)).Index) = j
        Next

        ' All row processing, deletion and in-batch resolving run only when a non-empty ID column
        ' list was received.
        If ISS.Length > 0 AndAlso sIDColumns <> "" Then
            For j = 0 To ISS.GetUpperBound(0)
                Dim ColLookupIDX As Integer = tData.Columns.Column(ISS(j)).Index
                ' Example: a row with Item_ID 42, where tAttachments maps 42 to Guid G. If G
                ' exists locally as 1007, the row gets 1007 and is updated later. Otherwise it
                ' gets 0 and is marked for insertion.
                If ISS(j) = "Item_ID" Then
                    For i = 0 To tData.RowCount - 1
                        Dim oldid As Long = CLng(tData.GetValue(i, ColLookupIDX))
                        Dim LookupGuid As String = CStr(htItemIDToGuidTranslation(oldid))
                        Dim LookupID As Long
                        If htGuidToItemIDTranslation.ContainsKey(LookupGuid) Then
                            LookupID = CLng(htGuidToItemIDTranslation.Item(LookupGuid))
                            htItemIDrequireUpdateMapped.Item(i) = 1
                        Else
                            LookupID = 0

                            htItemIDrequireUpdate.Item(i) = 1
                        End If
                        tData.SetValue(i, ColLookupIDX, LookupID)
                    Next

                    Continue For
                End If

                ' Reference columns go through the same Guid lookup. Unresolved cases are sorted
                ' by where the target item will come from.
                If Not htItemSrvSide.ContainsKey(ISS(j)) Then
                    For i = 0 To tData.RowCount - 1
                        Dim RowID As Long = CLng(tData.GetValue(i, ColLookupIDX))
                        Dim Guid As String = CStr(htItemIDToGuidTranslation(RowID))
                        If Guid <> "" Then
                            ' A Guid with no local row gives 0 here.
                            RowID = CLng(htGuidToItemIDTranslation.Item(Guid))
                            If RowID = 0 Then
                                ' The referenced item is in this batch, so its ID is filled in
                                ' after all rows are queued.
                                If htDataGuidToRowIDTranslation.ContainsKey(Guid) Then
                                    Dim ismi As New BusinessObjects.ResolveStruct(Guid, CStr(tData.GetValue(i, iGuidIDX)), ISS(j), CStr(htTranslateColumns.Item(ISS(j))))
                                    alImportResolveStructs.Add(ismi)
                                Else
                                    ' The ID or placeholder recorded by an earlier import call is
                                    ' used if there is one, otherwise the Guid itself. The
                                    ' reference is then deferred to a later call.
                                    Dim ResolveID As String = DirectCast(htItemIDResolveGuidtoID.Item(Guid), String)
                                    If ResolveID = "" Then
                                        ResolveID = Guid
                                    End If
                                    Dim ismi As New BusinessObjects.ResolveStruct(ResolveID, CStr(tData.GetValue(i, iGuidIDX)), ISS(j), CStr(htTranslateColumns.Item(ISS(j))))
                                    alResolveLaterGuids.Add(ismi)
                                End If
                            End If
                        Else
                            ' The exported ID has no Guid mapping, so the insert writes NULL for
                            ' this reference.
                            replaceowner(j, i) = True
                            RowID = 0
                        End If
                        ' The column now holds a local ID, or 0 while unresolved.
                        tData.SetValue(i, ColLookupIDX, RowID)
                    Next
                End If
            Next
            For i = 0 To tData.RowCount - 1
                Dim doImport As Boolean = True

                Dim ItemGuid As String = CStr(tData.GetValue(i, "Item_Guid"))
                If Not htOverriddenItemGuids.ContainsKey(ItemGuid) Then
                    Dim BOID As String = CStr(tData.GetValue(i, "Item_BOID"))

                    Dim GuidlessColumns() As String = {"FileData_Name", "FileData_Description", "FileData_Type"}
                    ' Every non-overridden row first gets its own tbw2FilesData row, even if the
                    ' item turns out not to be imported. Such a row stays unreferenced and is
                    ' removed by the cleanup at the end.
                    Dim inssql As String = "INSERT INTO tbw2FilesData (FileData_Hashcode,FileData_Size,FileData_SizeUncompressed,FileData_IsCompressed," + Join(GuidlessColumns, ",") + ") VALUES ("
                    inssql += TextConverter.ByteArrayToText(CType(tData.GetValue(i, "FileData_Hashcode"), Byte()))
                    inssql += "," & tData.GetValue(i, "FileData_Size")
                    inssql += "," & tData.GetValue(i, "FileData_SizeUncompressed")
                    ' CInt turns a Boolean True into -1, and Math.Abs makes that 1.
                    inssql += "," & Math.Abs(CInt(tData.GetValue(i, "FileData_IsCompressed")))
                    For Each c As String In GuidlessColumns
                        inssql += ",'" + Replace(CStr(tData.GetValue(i, c)), "'", "''") + "'"
                    Next
                    inssql += ")"
                    dbs.AddSQL(inssql)
                    ' The new FileData_ID is selected into result set FileData. Later statements
                    ' of this row refer to it through the [{ResultSet.FileData.FileData_ID}]
                    ' placeholder, so this select must precede them.
                    dbs.AddSelect("FileData", CurrentInstance.DBHelper.SelectLastIdentity("tbw2FilesData", "FileData_ID"))

                    Dim ImageParams As New List(Of KeyValuePair(Of String, Object))
                    ' The file content is passed to a stored procedure as a parameter instead of
                    ' being put into the INSERT text.
                    ImageParams.Add(New KeyValuePair(Of String, Object)("Image", CType(tData.GetValue(i, "FileData_Data"), Byte())))
                    ImageParams.Add(New KeyValuePair(Of String, Object)("ID", "[{ResultSet.FileData.FileData_ID}]"))
                    dbs.AddProcedureCall("FileDataUpd", "CYRIVO_Images_FileData_Data", ImageParams)

                    If htItemIDrequireUpdate.ContainsKey(i) Then
                        ' The script timeout grows by 100 for each inserted, updated or deleted
                        ' item.
                        dbs.Timeout += 100

                        ' This is the mutation type written later: 0 for a created item and 1 for
                        ' an updated item. Deletions use 2.
                        sNewBObjIDField = "0"
                        dbs.AddSQL("INSERT INTO tbw2Items (Item_Guid, Item_BOID, Item_Creation_Session_ID, Item_Mutation_Session_ID ) VALUES ('" + Replace(ItemGuid, "'", "''") + "', " + BOID + ", " & SessionID & ", " & SessionID & ")")
                        ' The result set name contains the Guid, so each new item gets a distinct
                        ' placeholder. Newid is that placeholder text, not a number.
                        dbs.AddSelect("Import_" + ItemGuid + "_Items", DBHelper.SelectLastIdentity("tbw2Items", "Item_ID"))
                        Newid = "[{ResultSet.Import_" + ItemGuid + "_Items.Item_ID}]"

                        ' Recording the placeholder lets later import calls on this script refer
                        ' to this item before it exists.
                        htItemIDResolveGuidtoID(ItemGuid) = Newid

                        For j = 0 To SQLTables.GetUpperBound(0)
                            SQLTab = SQLTables(j).ToLower(CultureInfo.InvariantCulture)
                            ' Each table row starts with the new item ID in its ID column and the
                            ' BOID in its BOID column.
                            Dim sqltext As String = "INSERT INTO " + SQLTables(j) + " ( " + SQLInsertSourceIDs(j) + "," + SQLInsertDestinationIDs(j)
                            Dim values As String = " ) VALUES (" + Newid + "," + BOID
                            Dim params(tData.Columns.Count - 1) As Object
                            Dim parami As Integer = 0
                            For ColumnIdx As Integer = 0 To tData.Columns.Count - 1
                                Dim pcol As Column = tData.Columns.Column(ColumnIdx)
                                Dim ColumnName As String = pcol.Name
                                ' Item_ columns, File_Folder_ID, File_Owner_User_ID and the
                                ' table's own ID columns are not copied from the data.
                                If pcol.m_Name = "File_Folder_ID" OrElse pcol.m_Name = "File_Owner_User_ID" OrElse ColumnName.StartsWith("Item_") OrElse ColumnName = SQLInsertSourceIDs(j) OrElse ColumnName = SQLInsertDestinationIDs(j) Then
                                    GoTo ContinueColumnLoop
                                End If
                                ' Only columns mapped to this table are written, so each column
                                ' lands in at most one target table.
                                If Not htTranslateColumns.ContainsKey(pcol.m_Name) Then
                                    GoTo ContinueColumnLoop
                                End If
                                If String.Equals(CStr(htTranslateColumns(pcol.m_Name)), SQLTab, StringComparison.InvariantCultureIgnoreCase) Then
                                    'sql needed
                                    Dim iSourceIdx As Integer = iDestinationIDXToSourceIDX(ColumnIdx)
                                    Select Case pcol.DataType
                                        ' Binary columns are written after the insert by a stored
                                        ' procedure call.
                                        Case DataTypeEnum.tByteArray
                                        ' Strings are passed as parameters. The value at params
                                        ' index parami-1 is named @parami, so the first string
                                        ' becomes @1.
                                        Case DataTypeEnum.tString
                                            sqltext += "," + ColumnName
                                            params(parami) = CType(tData.GetValue(i, ColumnIdx), String)
                                            parami += 1
                                            values += ",@" + CStr(parami)
                                        Case DataTypeEnum.tUniqueID
                                            sqltext += "," + ColumnName
                                            ' Empty unique IDs are written as NULL.
                                            If CStr(tData.GetValue(i, ColumnIdx)) = "" Then
                                                values += ",NULL"
                                            Else
                                                values += ",'" + Replace(CStr(tData.GetValue(i, ColumnIdx)), "'", "''") + "'"
                                            End If
                                        Case DataTypeEnum.tBoolean
                                            sqltext += "," + ColumnName
                                            values += "," & Math.Abs(CInt(tData.GetValue(i, ColumnIdx)))
                                        ' A remapped reference flagged in replaceowner is written
                                        ' as NULL. A File_FileData_ID that is not remapped points
                                        ' at the FileData row queued above for this item.
                                        Case DataTypeEnum.tLong, DataTypeEnum.tString
                                            sqltext += "," + ColumnName
                                            If iSourceIdx >= 0 Then
                                                If replaceowner(iSourceIdx, i) Then
                                                    values += ",NULL"
                                                Else
                                                    values += "," + tData.GetValueSQL(i, ColumnIdx, True)
                                                End If
                                            Else
                                                If ColumnName = "File_FileData_ID" Then
                                                    values += ",[{ResultSet.FileData.FileData_ID}]"
                                                Else
                                                    values += "," + tData.GetValueSQL(i, ColumnIdx, True)
                                                End If
                                            End If
                                        Case Else
                                            sqltext += "," + ColumnName
                                            values += "," + tData.GetValueSQL(i, ColumnIdx, True)
                                    End Select
                                End If
ContinueColumnLoop:
                            Next
                            sqltext += values + ")"
                            ' Trims params to the number used. With no string columns this leaves
                            ' an empty array.
                            ReDim Preserve params(parami - 1)
                            dbs.AddSQL(sqltext, params)
                        Next
                    ElseIf ImportWithoverride Then
                        dbs.Timeout += 100
                        sNewBObjIDField = "1"
                        ' Item_ID already holds the local ID set by the remapping above.
                        Newid = CStr(tData.GetValue(i, "Item_ID"))

                        htItemIDResolveGuidtoID.Item(ItemGuid) = Newid

                        For j = 0 To SQLTables.GetUpperBound(0)
                            SQLTab = SQLTables(j).ToLower(CultureInfo.InvariantCulture)
                            ' Each table row of the item gets the incoming BOID. File_Folder_ID
                            ' and File_Owner_User_ID are cleared to NULL instead of being copied.
                            Dim SqlTxt As String = "UPDATE " + SQLTables(j) + " SET " + SQLInsertDestinationIDs(j) + "=" + BOID
                            Dim params(tData.Columns.Count - 1) As Object
                            Dim parami As Integer = 0
                            For ColumnIdx As Integer = 0 To tData.Columns.Count - 1
                                Dim pcol As Column = tData.Columns.Column(ColumnIdx)
                                Dim ColumnName As String = pcol.Name
                                If pcol.m_Name = "File_Folder_ID" OrElse pcol.m_Name = "File_Owner_User_ID" Then
                                    SqlTxt += "," + ColumnName + "=NULL"
                                    GoTo continueupdatecolumnlabel
                                End If

                                If ColumnName.StartsWith("Item_") OrElse ColumnName = SQLInsertSourceIDs(j) OrElse ColumnName = SQLInsertDestinationIDs(j) OrElse Not htTranslateColumns.ContainsKey(pcol.m_Name) Then
                                    GoTo continueupdatecolumnlabel
                                End If
                                If String.Equals(CStr(htTranslateColumns(pcol.m_Name)), SQLTab, StringComparison.InvariantCultureIgnoreCase) Then
                                    'sql needed
                                    Select Case pcol.DataType
                                        Case DataTypeEnum.tString
                                            params(parami) = CStr(tData.GetValue(i, ColumnIdx))
                                            parami += 1

                                            SqlTxt += "," + ColumnName + "=@" + CStr(parami)
                                        Case DataTypeEnum.tUniqueID
                                            If CStr(tData.GetValue(i, ColumnIdx)) = "" Then
                                                SqlTxt += "," + ColumnName + "=NULL"
                                            Else
                                                SqlTxt += "," + ColumnName + "='" + Replace(CStr(tData.GetValue(i, ColumnIdx)), "'", "''") + "'"
                                            End If
                                        Case DataTypeEnum.tBoolean
                                            SqlTxt += "," + ColumnName + "=" + CStr(Math.Abs(CInt(tData.GetValue(i, ColumnIdx))))
                                        ' Longs and other non-string types are written as SQL
                                        ' literals. File_FileData_ID is pointed at this row's new
                                        ' FileData entry.
                                        Case Else
                                            If ColumnName = "File_FileData_ID" Then
                                                SqlTxt += "," + ColumnName + "=[{ResultSet.FileData.FileData_ID}]"
                                            Else
                                                SqlTxt += "," + ColumnName + "=" + tData.GetValueSQL(i, ColumnIdx, True)
                                            End If
                                    End Select
                                End If
continueupdatecolumnlabel:
                            Next
                            ' Only rows whose item ID column equals the local item ID are updated.
                            SqlTxt += " WHERE " + SQLInsertSourceIDs(j) + "=" + Newid
                            ReDim Preserve params(parami - 1)
                            dbs.AddSQL(SqlTxt, params)
                        Next


                        ' Example: an item that is local under BOID 5 and arrives with BOID 7 is
                        ' moved to 7. A delete event is posted under 5 and a create event under 7,
                        ' each with its own mutation.
                        If CLng(htDestinationBOID.Item(CLng(Newid))) <> CLng(BOID) Then
                            dbs.AddSQL("UPDATE tbw2Items SET Item_BOID=" + BOID + " WHERE Item_ID=" + Newid)
                            dbs.AddSQL("UPDATE tbw2Mutations SET Mutation_Item_BOID=" + BOID + " WHERE Mutation_Item_ID=" + Newid)

                            ' A stored BOID of 0 means there is no earlier business object, so no
                            ' delete event is posted.
                            If CLng(htDestinationBOID.Item(CLng(Newid))) <> 0 Then
                                Dim oldboi As BusinessObjectInfo = ConfigurationInfo.BusinessObjectInfos(CLng(htDestinationBOID.Item(CLng(Newid))))
                                ' Events go to the server only when the business object allows
                                ' server create, update and delete events. Otherwise they are
                                ' posted locally.
                                If oldboi.AllowServerEventsCreateUpdateDelete Then
                                    PostServerEvent(dbs, ServerEventEnum.DeleteEvent, CLng(Newid), oldboi.ID, User.ID, Long.MaxValue)
                                Else
                                    PostLocalServerEvent(dbs, ServerEventEnum.DeleteEvent, CLng(Newid), oldboi.ID, User.ID, Long.MaxValue)
                                End If
                                WriteMutation(dbs, Newid, oldboi.ID)
                            End If

                            Dim newboi As BusinessObjectInfo = ConfigurationInfo.BusinessObjectInfos(CLng(BOID))
                            If newboi.AllowServerEventsCreateUpdateDelete Then
                                PostServerEvent(dbs, ServerEventEnum.CreateEvent, CLng(Newid), newboi.ID, User.ID, Long.MaxValue)
                            Else
                                PostLocalServerEvent(dbs, ServerEventEnum.CreateEvent, CLng(Newid), newboi.ID, User.ID, Long.MaxValue)
                            End If
                            WriteMutation(dbs, Newid, newboi.ID)
                        End If
                    Else
                        ' The existing item is left as it is, and no binary data or mutation is
                        ' written for it.
                        doImport = False
                    End If


                    If doImport Then
                        ' Binary columns mapped to any table are uploaded by a procedure named
                        ' after the column and keyed by Newid. For new items Newid is still a
                        ' placeholder, so this must follow the insert.
                        For ColumnIdx As Integer = 0 To tData.Columns.Count - 1
                            If htTranslateColumns.ContainsKey(tData.Columns.Column(ColumnIdx).m_Name) Then
                                Select Case tData.Columns.Column(ColumnIdx).DataType
                                    Case DataTypeEnum.tByteArray
                                        Dim Params As New List(Of KeyValuePair(Of String, Object))
                                        Params.Add(New KeyValuePair(Of String, Object)("Image", CType(tData.GetValue(i, ColumnIdx), Byte())))
                                        Params.Add(New KeyValuePair(Of String, Object)("ID", Newid))
                                        dbs.AddProcedureCall("ImageUpdate", "CYRIVO_Images_" + tData.Columns.Column(ColumnIdx).Name, Params)
                                End Select
                            End If
                        Next

                        ' The mutation ID selected into result set Mutations becomes the item's
                        ' new Item_Version in the next statement.
                        dbs.AddSQL("INSERT INTO tbw2Mutations (Mutation_Item_ID,Mutation_Item_BOID,Mutation_Session_ID,Mutation_CacheRelated,Mutation_Type,Mutation_User_ID) VALUES (" + Newid + "," + CStr(tData.GetValue(i, "Item_BOID")) + "," & SessionID & ",1," + sNewBObjIDField + "," & User.ID & ")")
                        dbs.AddSelect("Mutations", DBHelper.SelectLastIdentity("tbw2Mutations", "Mutation_ID"))
                        dbs.AddSQL("UPDATE tbw2Items SET Item_Version=[{ResultSet.Mutations.Mutation_ID}],Item_MutationDate=GetDate(),Item_Mutation_Session_ID=" & SessionID & ",Item_Mutations=Item_Mutations+1 WHERE Item_ID=" + Newid)
                        dbs.AddSQL("DELAYED INSERT INTO tbw2CacheUpdates (CacheUpdate_Item_ID, CacheUpdate_Item_BOID, CacheUpdate_MutationType) VALUES (" + Newid + "," + CStr(tData.GetValue(i, "Item_BOID")) + ", 3)")
                    End If
                End If
            Next

            ' Runs after all inserts and updates of this batch. Each stale item loses its rows in
            ' every target table, its item row and its earlier mutations, then gets a single
            ' delete mutation that carries its Guid.
            If DeleteLocalData Then
                For i = 0 To OldItemGuidList.Count - 1
                    dbs.Timeout += 100

                    ' Each entry of OldItemGuidList is a row index into TToDelete, not a Guid.
                    Newid = CStr(TToDelete.GetValue(CInt(OldItemGuidList(i)), "Item_ID"))
                    sBOID = CStr(TToDelete.GetValue(CInt(OldItemGuidList(i)), "Item_BOID"))
                    Dim sGuid As String = CStr(TToDelete.GetValue(CInt(OldItemGuidList(i)), "Item_Guid"))
                    For j = 0 To SQLTables.GetUpperBound(0)
                        dbs.AddSQL("DELETE FROM " + SQLTables(j) + " WHERE " + SQLInsertSourceIDs(j) + " = " + Newid)
                    Next
                    dbs.AddSQL("DELETE FROM tbw2Items WHERE Item_ID = " + Newid)
                    dbs.AddSQL("DELETE FROM tbw2Mutations WHERE Mutation_Item_ID = " + Newid)
                    dbs.AddSQL("INSERT INTO tbw2Mutations (Mutation_Item_ID, Mutation_Item_BOID, Mutation_Session_ID, Mutation_CacheRelated, Mutation_Type, Mutation_Item_Guid, Mutation_User_ID) VALUES (" & Newid & "," + sBOID + "," & SessionID & ",1,2,'" + Replace(sGuid, "'", "''") + "'," & User.ID & ")")
                    dbs.AddSQL("DELAYED INSERT INTO tbw2CacheUpdates (CacheUpdate_Item_ID, CacheUpdate_Item_BOID, CacheUpdate_MutationType) VALUES (" + Newid + "," + sBOID + ", 2)")
                Next
            End If

            ' Hands the in-batch references to ResolveStruct.Resolve once every new item in the
            ' batch has registered its placeholder.
            BusinessObjects.ResolveStruct.Resolve(Me, dbs, alImportResolveStructs)
        End If

        ' Removes every tbw2FilesData row that no tbw2Files row references, including FileData
        ' rows queued above for skipped items. It also runs when no ID columns were received, but
        ' not after a skip or an early return.
        dbs.AddSQL("DELETE FROM tbw2FilesData WHERE NOT EXISTS (SELECT File_ID FROM tbw2Files WHERE File_FileData_ID = FileData_ID)")
SkipLabel:
    End Sub

End Class
