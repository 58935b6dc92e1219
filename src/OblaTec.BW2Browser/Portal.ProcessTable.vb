Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global

Partial Public Class Portal
    Implements IDisposable

#Region "Import/Export"

#Region "Shared functions"

#Region "ProcessTable"

    ''' <summary>
    ''' Builds database statements in the DBScript that bring the stored objects of one
    ''' business-object type in line with imported rows. tnew holds the incoming rows and told the
    ''' cached rows. The statements are only queued in dbs and are not run here. Rows whose
    ''' Item_Guid is in DontTouchHT are never deleted, updated or inserted. Columns named in
    ''' DontUpdateFieldsHT are left out of the UPDATE statements but not out of the INSERT
    ''' statements.
    ''' </summary>
    Private Sub ProcessTable(ByVal dbs As DBScript, ByVal tnew As Table, ByVal told As Table, ByVal tablename As String, ByVal idfield As String, ByVal boidfield As String, ByVal htBOMapper As Hashtable, ByVal DontTouchHT As Hashtable, Optional ByVal DontUpdateFieldsHT As Hashtable = Nothing)
        'fetch some more information about the table for the current BO 
        'the given table was only for a rough identification --> could be anything of subtables also
        tablename = ""
        ' The tablename, idfield and boidfield values passed in are discarded. The three strings
        ' are rebuilt here as ';'-prefixed lists, one entry per business-object table that tnew's
        ' columns point to.
        idfield = ""
        boidfield = ""
        ' A column counts as a table key when its lower-cased name does not start with "item_",
        ' ends with "_id" and has no other underscore. For example, "image_id" qualifies but
        ' "image_sub_id" does not. Any exception while checking one column is swallowed, and that
        ' column is skipped.
        For i As Integer = 0 To tnew.Columns.Count - 1
            Try
                Dim tmp As String = tnew.Columns.Column(i).Name.ToLower(CultureInfo.InvariantCulture)
                If Not tmp.StartsWith("item_") Then
                    If tmp.EndsWith("_id") Then
                        If tmp.Substring(0, tmp.Length - 3).IndexOf("_") < 0 Then
                            ' The table is found from the key column's name. When no table is
                            ' found, the column adds nothing to the lists.
                            Dim _tn As String = ConfigurationInfo.GetTableByColumn(tmp)
                            If _tn <> "" Then
                                Dim _tableinfo As Infos.DatabaseTableInfo = ConfigurationInfo.GetTableInfo(_tn)
                                ' The three lists grow in step, so the same index in each refers
                                ' to one table. For example, key columns Image_ID and Stream_ID
                                ' give ";tA;tB". After Substring(1) and Split this becomes {tA,
                                ' tB}, matched with the ID and BOID columns in the same order.
                                tablename &= ";" & _tableinfo.Name
                                idfield &= ";" & _tableinfo.IDColumn
                                boidfield &= ";" & _tableinfo.BOIDColumn
                            End If
                        End If
                    End If
                End If
            Catch
            End Try
        Next
        ' When no key column maps to a table, nothing at all is queued for these rows.
        If tablename = "" Then
            'no table found
            '==> not updatable
        Else
            Dim _tablename() As String = Split(tablename.Substring(1), ";")
            Dim _idfield() As String = Split(idfield.Substring(1), ";")
            Dim _boidfield() As String = Split(boidfield.Substring(1), ";")
            'go on with our shared funcs for copying
            Dim i As Integer
            Dim sql As String, sql2 As String
            Dim ht As New Hashtable()
            ' ht maps each cached Item_Guid to its stored Item_ID. This is the id that later
            ' DELETE and UPDATE statements target. A duplicate guid in told makes Add throw here.
            For i = 0 To told.RowCount - 1
                ht.Add(told.GetValue(i, "Item_Guid"), told.GetValue(i, "Item_ID"))
            Next
            ' ht2 holds every incoming guid. The second pass uses it to find cached objects that
            ' are no longer present in the import.
            Dim ht2 As New Hashtable()
            'Hashtable check for deleted items
            For i = 0 To tnew.RowCount - 1

                ht2.Add(CStr(tnew.GetValue(i, "Item_Guid")), CLng(tnew.GetValue(i, "Item_ID")))
            Next

            ' ht3 collects incoming guids whose compared columns all equal the cached values. Both
            ' later passes leave these rows alone.
            Dim ht3 As New Hashtable
            'first pass: check if real objects were changed
            '  id=cache, tnew = new data, told=cached data
            Try
                For Each dic As DictionaryEntry In ht2
                    ' Protected guids, and guids not yet stored, are not compared here. Protected
                    ' guids are skipped in every pass. Guids not yet stored are handled by the
                    ' insert branch of the third pass.
                    If DontTouchHT.ContainsKey(dic.Key) OrElse _
                                            Not ht.ContainsKey(dic.Key) Then
                        'DONT touch yet: wait until after all the mapping is done!

                    Else
                        Dim irold As Integer = told.GetRowIndex(CStr(dic.Key), "Item_Guid")
                        Dim irnew As Integer = tnew.GetRowIndex(CStr(dic.Key), "Item_Guid")
                        If irold >= 0 Then
                            Dim different As Boolean = False
                            Try
                                ' Only ordinary data columns are compared. Item_ columns, key and
                                ' BOID columns, and attachment counters are excluded, because they
                                ' differ between systems or are maintained elsewhere.
                                For col As Integer = 0 To tnew.Columns.Count - 1
                                    Dim tc As Column = tnew.Columns.Column(col)
                                    Dim fn As String = tc.Name.ToLower(CultureInfo.InvariantCulture)
                                    If Not fn.StartsWith("item_") AndAlso Not fn.EndsWith("_id") AndAlso Not fn.EndsWith("_boid") AndAlso Not fn.EndsWith("_attachmentcount") Then
                                        ' A column that is missing from the cached table sets
                                        ' different to False, which ends the comparison for this
                                        ' row.
                                        If told.Columns(fn) Then
                                            Dim valnew As Object = tnew.GetValue(irnew, fn)
                                            Dim valold As Object = told.GetValue(irold, fn)
                                            ' Each comparison assigns the result of an equality
                                            ' test to different. A column whose values match
                                            ' therefore leaves it True, and a mismatch sets it
                                            ' False. For example, "A" vs "A" gives True, but 3 vs
                                            ' 4 gives False and exits.
                                            Select Case tc.DataType
                                                Case DataTypeEnum.tBoolean
                                                    different = CBool(valnew) = CBool(valold)
                                                Case DataTypeEnum.tByte
                                                    different = CByte(valnew) = CByte(valold)
                                                Case DataTypeEnum.tByteArray
                                                    ' Byte arrays are compared by the text form of their
                                                    ' file hash rather than byte by byte.
                                                    different = (TextConverter.ByteArrayToText(FileManager.GetFileHash(CType(valnew, Byte()))) = TextConverter.ByteArrayToText(FileManager.GetFileHash(CType(valold, Byte()))))
                                                Case DataTypeEnum.tDate
                                                    different = CDate(valnew) = CDate(valold)
                                                Case DataTypeEnum.tDecimal
                                                    different = CDec(valnew) = CDec(valold)
                                                Case DataTypeEnum.tDouble
                                                    different = CDbl(valnew) = CDbl(valold)
                                                Case DataTypeEnum.tShort, DataTypeEnum.tInteger, DataTypeEnum.tLong
                                                    different = CLng(valnew) = CLng(valold)
                                                Case DataTypeEnum.tString, DataTypeEnum.tString
                                                    different = CStr(valnew) = CStr(valold)
                                                Case Else
                                                    different = False
                                            End Select
                                        Else
                                            different = False
                                        End If
                                        ' The loop stops at the first column whose comparison
                                        ' yields False. A row reaches ht3 only when every compared
                                        ' column yields True and no conversion throws. A row with
                                        ' no compared columns keeps the initial False.
                                        If different = False Then
                                            Exit For
                                        End If
                                    End If
                                Next
                            Catch
                                ' Any conversion failure, such as CDate on an empty value, makes
                                ' the row count as not matching. The row is then not added to ht3.
                                different = False
                            End Try
                            ' Marked guids are excluded from deletion below and skipped by the
                            ' update/insert pass.
                            If different Then
                                ht3(dic.Key) = 1
                            End If
                        End If
                    End If
                Next
            Catch
            End Try
            Dim tmp As String
            'Second pass: check all other items not existing anymore and delete them
            For i = 0 To told.RowCount - 1
                tmp = CStr(told.GetValue(i, "Item_Guid"))
                ' A cached object is deleted only if its guid is absent from the import, is not
                ' protected and is not in ht3.
                If Not ht2.ContainsKey(tmp) AndAlso Not DontTouchHT.ContainsKey(tmp) AndAlso Not ht3.ContainsKey(tmp) Then
                    'Geloeschtes Obj loeschen
                    dbs.IntegerItem("SolutionImportBusinessObjectDeleted") += 1
                    Dim sGuid As String = CStr(told.GetValue(i, "Item_Guid"))
                    ' The Item_ID of the cached object is looked up through its guid and turned
                    ' into SQL literal text.
                    Dim id As String = CStr(CLng(ht(sGuid)))

                    'Delete from all BO tables
                    For iTable As Integer = 0 To _tablename.GetUpperBound(0)
                        ' The object's row is removed from every business-object table it may
                        ' span. These deletes are queued with AddSQLIgnoreException, while the
                        ' item and mutation deletes below use AddSQL.
                        dbs.AddSQLIgnoreException("DELETE FROM " & _tablename(iTable) & " WHERE " & _idfield(iTable) & " = " & id)
                    Next
                    'Delete from tbw2Items and tbw2Mutations
                    dbs.AddSQL("DELETE FROM tbw2Items WHERE Item_ID = " & id)
                    ' Earlier mutation history of the item is removed before a single deletion
                    ' record is written. Type 2 marks a deletion, and the guid is passed as
                    ' parameter @1. No version or date update follows for deleted items.
                    dbs.AddSQL("DELETE FROM tbw2Mutations WHERE Mutation_Item_ID = " & id)
                    'log deletion into Mutations but omit version/date update
                    dbs.AddSQL("INSERT INTO tbw2Mutations (Mutation_Item_ID, Mutation_Item_BOID, Mutation_Session_ID, Mutation_CacheRelated, Mutation_Type, Mutation_Item_Guid ) VALUES (" & id _
                        & "," & CStr(told.GetValue(i, "Item_BOID")) _
                        & "," & CStr(SessionID) _
                        & ",1,2,@1)", New Object() {sGuid})
                    ' A cache update of type 2 is queued so that the deletion reaches the cache.
                    dbs.AddSQL("DELAYED INSERT INTO tbw2CacheUpdates (CacheUpdate_Item_ID, CacheUpdate_Item_BOID, CacheUpdate_MutationType) VALUES (" & id _
                     & ", " & CStr(told.GetValue(i, "Item_BOID")) _
                     & ", 2)")

                End If
            Next
            Dim sGuidOBJ As String
            '3rd pass: update objects or insert
            For i = 0 To tnew.RowCount - 1
                'changed objects:
                sGuidOBJ = CStr(tnew.GetValue(i, "Item_Guid"))
                ' Each incoming row that is neither protected nor marked in ht3 is either updated
                ' (its guid is already stored) or inserted as a new object.
                If Not DontTouchHT.ContainsKey(sGuidOBJ) AndAlso Not ht3.ContainsKey(sGuidOBJ) Then
                    If ht.ContainsKey(sGuidOBJ) Then 'REPLACED
                        dbs.IntegerItem("SolutionImportBusinessObjectUpdated") += 1
                        ' The existing Item_ID is reused, so every table of the object is updated
                        ' in place under the same id.
                        Dim id As String = CStr(ht(CStr(tnew.GetValue(i, "Item_Guid"))))

                        For ti As Integer = 0 To _tablename.GetUpperBound(0)

                            tablename = _tablename(ti)
                            idfield = _idfield(ti)

                            ' The key column's prefix selects which tnew columns belong to this
                            ' table. For example, "Image_ID" gives "image", which matches
                            ' "Image_Name" case-insensitively.
                            Dim fieldpart As String = _idfield(ti).Substring(0, _idfield(ti).Length - 3).ToLower(CultureInfo.InvariantCulture)

                            ' Each table after the first gets a bare row with just the id and
                            ' BOID, but only when a select on the id returns nothing. This gives
                            ' the UPDATE below a row to change. The first table is updated without
                            ' this check.
                            If ti > 0 Then
                                boidfield = _boidfield(ti)
                                dbs.AddSelect("Xtable", "SELECT " & idfield & " FROM " & tablename & " WHERE " & idfield & "=" & id)
                                dbs.AddIf(DBCondition.Empty, "Xtable")
                                ' htBOMapper turns the imported Item_BOID into the key under which
                                ' BusinessObjectInfos holds the local type. The local ID found
                                ' that way is written, not the imported number.
                                dbs.AddSQL("INSERT INTO " & tablename & " (" & idfield & "," & boidfield & ") VALUES (" & id & "," & m_App.Portal.ConfigurationInfo.BusinessObjectInfos(CStr(htBOMapper(CLng(tnew.GetValue(i, "Item_BOID"))))).ID & ")")
                                dbs.AddEndIf()
                            Else
                                'reflect changes:
                                boidfield = _boidfield(ti)
                            End If
                            ' The SET list always starts with the BOID column. If no other column
                            ' qualifies, trimming the trailing comma leaves "SET boid = n", which
                            ' is still a valid statement.
                            sql = "UPDATE " & tablename & " SET " & boidfield & " = " & m_App.Portal.ConfigurationInfo.BusinessObjectInfos(CStr(htBOMapper(CLng(tnew.GetValue(i, "Item_BOID"))))).ID & ","

                            ' args is sized for the worst case and shrunk later. ii counts the
                            ' parameters used.
                            Dim args() As Object = New Object(tnew.Columns.Count - 1) {}
                            Dim ii As Integer = 0
                            For col As Integer = 0 To tnew.Columns.Count - 1
                                ' A column goes into the SET list only when it carries this
                                ' table's prefix and is not an Item_, key or BOID column. The
                                ' comparison with idfield and boidfield is case-sensitive.
                                If tnew.Columns.Column(col).Name.StartsWith(fieldpart, StringComparison.InvariantCultureIgnoreCase) AndAlso Not tnew.Columns.Column(col).Name.StartsWith("Item_") AndAlso tnew.Columns.Column(col).Name <> idfield AndAlso tnew.Columns.Column(col).Name <> boidfield Then
                                    If DontUpdateFieldsHT Is Nothing OrElse Not DontUpdateFieldsHT.ContainsKey(tnew.Columns.Column(col).Name) Then
                                        Select Case tnew.Columns.Column(col).DataType
                                            Case DataTypeEnum.tString
                                                ' ii is incremented before the placeholder is
                                                ' written. So args(0) pairs with @1 and args(1) with
                                                ' @2, giving 1-based placeholders over a 0-based
                                                ' array.
                                                args(ii) = CStr(tnew.GetValue(i, col))
                                                ii += 1
                                                sql &= tnew.Columns.Column(col).Name & "=@" & ii & ","
                                            Case DataTypeEnum.tString
                                                If CStr(tnew.GetValue(i, col)) = "" Then
                                                    sql &= tnew.Columns.Column(col).Name & " = NULL,"
                                                Else
                                                    args(ii) = CStr(tnew.GetValue(i, col))
                                                    ii += 1
                                                    sql &= tnew.Columns.Column(col).Name & "=@" & ii & ","
                                                End If
                                            Case DataTypeEnum.tBoolean
                                                ' A VB True converts to -1. Math.Abs turns it into
                                                ' 1, so booleans are written as 1 or 0.
                                                sql &= tnew.Columns.Column(col).Name & " = " & Math.Abs(CInt(tnew.GetValue(i, col))) & ","
                                            Case DataTypeEnum.tByteArray
                                                ' Binary columns are not part of the UPDATE. Each
                                                ' known column is written through its own
                                                ' ImageUpdate procedure call keyed by the numeric
                                                ' id. Unknown binary columns show a message only in
                                                ' interactive mode and are otherwise skipped.
                                                Select Case tnew.Columns.Column(col).Name
                                                    Case "Image_Picture"
                                                        Dim colObj As Object = tnew.GetValue(i, tnew.Columns.Column(col).Name)
                                                        Dim _lFields As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, Object)) = _
                                                         New System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, Object))()
                                                        _lFields.Add(New System.Collections.Generic.KeyValuePair(Of String, Object)("Image", CType(colObj, Byte())))
                                                        _lFields.Add(New System.Collections.Generic.KeyValuePair(Of String, Object)("ID", CLng(id)))
                                                        dbs.AddProcedureCall("ImageUpdate", "CYRIVO_Images_Image_Picture", _lFields)
                                                    Case "Stream_Stream0"
                                                        Dim colObj As Object = tnew.GetValue(i, tnew.Columns.Column(col).Name)
                                                        Dim _lFields As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, Object)) = _
                                                         New System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, Object))()
                                                        _lFields.Add(New System.Collections.Generic.KeyValuePair(Of String, Object)("Image", CType(colObj, Byte())))
                                                        _lFields.Add(New System.Collections.Generic.KeyValuePair(Of String, Object)("ID", CLng(id)))
                                                        dbs.AddProcedureCall("ImageUpdate", "CYRIVO_Images_Stream_Stream0", _lFields)
                                                    Case "Stream_Stream1", "Stream_Stream2", "Stream_Stream3", "Stream_Stream4", "Stream_Stream5"
                                                        Dim colObj As Object = tnew.GetValue(i, tnew.Columns.Column(col).Name)
                                                        Dim _lFields As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, Object)) = _
                                                         New System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, Object))()
                                                        _lFields.Add(New System.Collections.Generic.KeyValuePair(Of String, Object)("Image", CType(colObj, Byte())))
                                                        _lFields.Add(New System.Collections.Generic.KeyValuePair(Of String, Object)("ID", CLng(id)))
                                                        dbs.AddProcedureCall("ImageUpdate", "CYRIVO_Images_" & tnew.Columns.Column(col).Name, _lFields)
                                                    Case Else
                                                        If Application.Interactive Then
                                                            MsgBox("unhandled stream-field: " & tnew.Columns.Column(col).Name)
                                                        End If
                                                End Select
                                            Case Else
                                                ' Every remaining type is inlined as a literal
                                                ' produced by CDBStr rather than passed as a
                                                ' parameter.
                                                sql &= tnew.Columns.Column(col).Name & " = " & CDBStr(tnew.GetValue(i, col)) & ","
                                        End Select
                                    End If
                                End If
                            Next

                            ' The trailing comma is cut off and the update is limited to this
                            ' object's id.
                            sql = sql.Substring(0, sql.Length - 1) & " WHERE " & idfield & " = " & id
                            ' args is shrunk to the parameters actually used. With ii = 0, ReDim
                            ' to -1 leaves an empty array.
                            ReDim Preserve args(ii - 1)
                            dbs.AddSQL(sql, args)
                        Next ti
                        ' The existing id is published as the Items result set. The mutation
                        ' statements after the If can then use [{ResultSet.Items.Item_ID}] in the
                        ' update and insert cases alike.
                        dbs.AddSelect("Items", "SELECT " & id & " AS Item_ID")
                    Else 'Neue/Geaenderte Objekte einfuegen
                        dbs.IntegerItem("SolutionImportBusinessObjectInserted") += 1
                        ' A new item row is created with the imported guid as parameter @1, the
                        ' local type ID, and the current session as both creating and mutating
                        ' session.
                        dbs.AddSQL("INSERT INTO tbw2Items (Item_Guid, Item_BOID, Item_Creation_Session_ID, Item_Mutation_Session_ID ) VALUES (@1, " & m_App.Portal.ConfigurationInfo.BusinessObjectInfos(CStr(htBOMapper(CLng(tnew.GetValue(i, "Item_BOID"))))).ID & ", " & CStr(SessionID) & ", " & CStr(SessionID) & ")", New Object() {CStr(tnew.GetValue(i, "Item_Guid"))})
                        ' The new identity is selected into Items. The per-table inserts and the
                        ' mutation statements refer to it through the [{ResultSet.Items.Item_ID}]
                        ' placeholder, so this select must come first.
                        dbs.AddSelect("Items", DBHelper.SelectLastIdentity("tbw2Items", "Item_ID", ""))
                        'import subtable data
                        For ti As Integer = 0 To _tablename.GetUpperBound(0)
                            Dim fieldpart As String = _idfield(ti).Substring(0, _idfield(ti).Length - 3).ToLower(CultureInfo.InvariantCulture)
                            tablename = _tablename(ti)
                            idfield = _idfield(ti)
                            boidfield = _boidfield(ti)
                            sql = "INSERT INTO " & tablename & " ( " _
                                & idfield & "," _
                                & boidfield & ","
                            ' Column names go into sql and values into sql2, and both are trimmed
                            ' and joined at the end. For example, Image_Name (string) and
                            ' Image_Visible (True) give "INSERT INTO t (
                            ' Image_ID,Image_BOID,Image_Name,Image_Visible) VALUES
                            ' ([{ResultSet.Items.Item_ID}],5,@1,1)".
                            sql2 = " ) VALUES ([{ResultSet.Items.Item_ID}]," _
                                & m_App.Portal.ConfigurationInfo.BusinessObjectInfos(CStr(htBOMapper(CLng(tnew.GetValue(i, "Item_BOID"))))).ID & ","
                            Dim args() As Object = New Object(tnew.Columns.Count - 1) {}
                            Dim ii As Integer = 0
                            For col As Integer = 0 To tnew.Columns.Count - 1
                                If tnew.Columns.Column(col).Name.StartsWith(fieldpart, StringComparison.InvariantCultureIgnoreCase) AndAlso Not tnew.Columns.Column(col).Name.StartsWith("Item_") AndAlso tnew.Columns.Column(col).Name <> idfield AndAlso tnew.Columns.Column(col).Name <> boidfield Then

                                    Select Case tnew.Columns.Column(col).DataType
                                        ' Binary columns are left out of the column list. They are
                                        ' written by the procedure calls queued after the INSERT.
                                        Case DataTypeEnum.tByteArray
                                            'append images
                                        Case DataTypeEnum.tString
                                            sql &= tnew.Columns.Column(col).Name & ","
                                            args(ii) = CStr(tnew.GetValue(i, col))
                                            ii += 1
                                            sql2 &= "@" & ii & ","
                                        Case DataTypeEnum.tString
                                            sql &= tnew.Columns.Column(col).Name & ","
                                            If CStr(tnew.GetValue(i, col)) = "" Then
                                                sql2 &= "NULL,"
                                            Else
                                                args(ii) = CStr(tnew.GetValue(i, col))
                                                ii += 1
                                                sql2 &= "@" & ii & ","
                                            End If
                                        Case DataTypeEnum.tBoolean
                                            sql &= tnew.Columns.Column(col).Name & ","
                                            sql2 &= Math.Abs(CInt(tnew.GetValue(i, col))) & ","
                                        Case Else
                                            sql &= tnew.Columns.Column(col).Name & ","
                                            ' Values of other types are inlined in SQL form
                                            ' through GetValueSQL.
                                            sql2 &= tnew.GetValueSQL(i, col, True) & ","
                                    End Select
                                End If
                            Next

                            sql = sql.Substring(0, sql.Length - 1) & sql2.Substring(0, sql2.Length - 1) & ")"
                            ' Unused parameter slots are dropped, as in the update branch, so the
                            ' parameter count matches the placeholders.
                            ReDim Preserve args(ii - 1)
                            dbs.AddSQL(sql, args)

                            ' This loop checks every byte-array column without the prefix filter
                            ' and runs once per table. For an object spanning two tables, each
                            ' binary column's ImageUpdate call is therefore queued twice, keyed by
                            ' the new item's id placeholder.
                            For col As Integer = 0 To tnew.Columns.Count - 1
                                Select Case tnew.Columns.Column(col).DataType
                                    Case DataTypeEnum.tByteArray
                                        Select Case tnew.Columns.Column(col).Name
                                            Case "Image_Picture"
                                                Dim colObj As Object = tnew.GetValue(i, tnew.Columns.Column(col).Name)
                                                Dim _lFields As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, Object)) = _
                                                 New System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, Object))()
                                                _lFields.Add(New System.Collections.Generic.KeyValuePair(Of String, Object)("Image", CType(colObj, Byte())))
                                                _lFields.Add(New System.Collections.Generic.KeyValuePair(Of String, Object)("ID", "[{ResultSet.Items.Item_ID}]"))
                                                dbs.AddProcedureCall("ImageUpdate", "CYRIVO_Images_Image_Picture", _lFields)
                                            Case "Stream_Stream0"
                                                Dim colObj As Object = tnew.GetValue(i, tnew.Columns.Column(col).Name)
                                                Dim _lFields As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, Object)) = _
                                                 New System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, Object))()
                                                _lFields.Add(New System.Collections.Generic.KeyValuePair(Of String, Object)("Image", CType(colObj, Byte())))
                                                _lFields.Add(New System.Collections.Generic.KeyValuePair(Of String, Object)("ID", "[{ResultSet.Items.Item_ID}]"))
                                                dbs.AddProcedureCall("ImageUpdate", "CYRIVO_Images_Stream_Stream0", _lFields)
                                            Case "Stream_Stream1", "Stream_Stream2", "Stream_Stream3", "Stream_Stream4", "Stream_Stream5"
                                                Dim colObj As Object = tnew.GetValue(i, tnew.Columns.Column(col).Name)
                                                Dim _lFields As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, Object)) = _
                                                 New System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, Object))()
                                                _lFields.Add(New System.Collections.Generic.KeyValuePair(Of String, Object)("Image", CType(colObj, Byte())))
                                                _lFields.Add(New System.Collections.Generic.KeyValuePair(Of String, Object)("ID", "[{ResultSet.Items.Item_ID}]"))
                                                dbs.AddProcedureCall("ImageUpdate", "CYRIVO_Images_" & tnew.Columns.Column(col).Name, _lFields)
                                            Case Else
                                                If Application.Interactive Then
                                                    MsgBox("unhandled stream-field: " & tnew.Columns.Column(col).Name)
                                                End If
                                        End Select
                                    Case Else
                                End Select
                            Next
                        Next ti
                    End If
                    ' The local type ID is resolved again for the mutation and cache records
                    ' shared by both branches.
                    Dim btypeid As Long = m_App.Portal.ConfigurationInfo.BusinessObjectInfos(CStr(htBOMapper(CLng(tnew.GetValue(i, "Item_BOID"))))).ID
                    'Mutation protokollieren
                    dbs.AddSQL("INSERT INTO tbw2Mutations (Mutation_Item_ID, Mutation_Item_BOID, Mutation_Session_ID, Mutation_CacheRelated, Mutation_Type, Mutation_User_ID ) VALUES ([{ResultSet.Items.Item_ID}]," _
                        & CStr(btypeid) _
                        & "," & CStr(SessionID) _
                        & ",1,3," & CStr(User.ID) & ")")
                    ' A type-3 mutation is logged for the current user. Its identity is selected
                    ' into Mutations so the item's version can be set to that mutation id.
                    dbs.AddSelect("Mutations", DBHelper.SelectLastIdentity("tbw2Mutations", "Mutation_ID", ""))
                    ' The item's version is set to the new mutation id. Its date and mutating
                    ' session are refreshed, and its mutation counter is increased by one.
                    dbs.AddSQL("UPDATE tbw2Items SET Item_Version = [{ResultSet.Mutations.Mutation_ID}], Item_MutationDate = GetDate(), Item_Mutation_Session_ID = " & CStr(SessionID) & ", Item_Mutations = Item_Mutations + 1 WHERE Item_ID = [{ResultSet.Items.Item_ID}]")
                    ' A cache update of type 3 is queued for the updated or inserted object, in
                    ' the same way that type 2 is queued for deletions.
                    dbs.AddSQL("DELAYED INSERT INTO tbw2CacheUpdates (CacheUpdate_Item_ID, CacheUpdate_Item_BOID, CacheUpdate_MutationType) VALUES ([{ResultSet.Items.Item_ID}]" _
                        & ", " & CStr(btypeid) _
                        & ", 3)")
                End If
            Next
        End If
    End Sub
#End Region

#End Region

#End Region

End Class
