' Exports the rows of a databound business object into a binary stream, and can merge query
' results built from batches of values. ExportAllItems walks the object's property infos to sort
' columns into ID, BOID and GUID-reference lists and a field-to-table map. It then builds a SELECT
' over tbw2Items joined with each extra table, runs it, and hands the resulting Table to
' ExportTable. ExportTable collects the referenced item IDs, looks up their item GUIDs in one
' query, then writes a versioned header, the data table, the ID-to-GUID table, the field map and
' the replacement values. An optional ItemTranslatorInfo is given ID mappings along the way and,
' when exporting as new items, receives fresh GUIDs. GetTableIn splits a value list into groups of
' four, runs one query per group and appends all rows into the first result.
Imports System.Data.SqlClient
Imports System.Text
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Views
Imports System.Collections.Specialized
Imports System.IO
Imports System.Web.UI
Imports OblaTec.BW2Browser.Communications.Contracts
Imports OblaTec.BW2Browser.Utils
Imports System.Data.Common
Partial Public Class Portal
    Implements IDisposable


    Public Sub ExportAllItems(ByVal boi As BusinessObjectInfo, ByVal bw As BinaryWriter, Optional ByVal AdditionalWhere As String = "", Optional ByVal SolutionGuid As String = "", Optional ByVal ItemTranslatorInfo As ItemTranslatorInfo = Nothing)
        ' Only databound objects have table rows to export; other types reach the
        ' ArgumentException.
        If boi.Type = BusinessObjectInfo.ObjectType.Databound Then
            Dim SQLselectPart1 As String = ""
            Dim SQLselectPart2 As String = ""
            Dim SQLselectPart2BO As String = ""
            Dim SQLselectPart2Guid As String = ""
            Dim FieldToTableHT As New Hashtable
            Dim i As Integer
            Dim PropIDHT As New Hashtable
            Dim PropHT As New Hashtable
            Dim SolutionPropName As String = ""

            For i = 0 To boi.PropertyInfos.Count - 1

                With boi.PropertyInfos.Item(i)
                    ' Columns of tbw2Items are already covered by SELECT *, so only properties of
                    ' joined tables are classified, but every property still goes into
                    ' FieldToTableHT. The branches are tested in order, so an ID property is never
                    ' also listed as a GUID reference.
                    If Not String.Equals(.m_Table, "tbw2items", StringComparison.InvariantCultureIgnoreCase) Then
                        If .m_PropertyType = PropertyInfo.PropertyTypeEnum.ID Then
                            SQLselectPart2 &= "," & .m_Name
                            ' PropIDHT keeps one ID column per table, so a later ID property for
                            ' the same table overwrites the earlier one, while SQLselectPart1
                            ' appends the table name each time.
                            PropIDHT(.m_Table) = .m_Name
                            SQLselectPart1 &= "," & .m_Table
                        ElseIf .m_PropertyType = PropertyInfo.PropertyTypeEnum.BOID Then
                            SQLselectPart2BO &= "," & .m_Name
                        ElseIf .m_BrowseGUID <> "" AndAlso .m_DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tID Then
                            SQLselectPart2Guid &= "," & .m_Name
                        ElseIf .m_DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tID AndAlso .m_AllowNull Then
                            SQLselectPart2Guid &= "," & .m_Name
                        ' A GUID property with this browse GUID marks the column used for the
                        ' solution filter; if several match, the last one is kept.
                        ElseIf .m_BrowseGUID = "fdd6c153-1360-46b2-b4cf-6d31648c4f6c" AndAlso .m_DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tGUID Then
                            SolutionPropName = .m_Name
                        End If
                    End If
                    FieldToTableHT.Item(.m_Name) = .m_Table

                End With
            Next

            Dim enm As IDictionaryEnumerator
            Dim de As DictionaryEntry
            Dim SQLString As String
            Dim SQLStarFrom As String
            SQLStarFrom = ""

            ' Each list starts with a leading comma, so appending SQLselectPart1 yields "FROM
            ' tbw2Items,tableA,tableB". The subquery limits rows to items whose Item_BOID is the
            ' ID of the business object's own item, and single quotes in the GUID are doubled.
            SQLStarFrom = "SELECT " & "*" & " FROM " & "tbw2Items" & SQLselectPart1 & " WHERE " & "Item_BOID" & "=(SELECT " & "Item_ID" & " FROM " & "tbw2Items" & " WHERE " & "Item_Guid" & "='" & (boi.GUID & "").Replace("'", "''") & "')"

            enm = PropIDHT.GetEnumerator
            While enm.MoveNext
                de = enm.Current
                ' Joins each extra table to tbw2Items by equating its ID column with Item_ID, e.g.
                ' " AND Cust_ID=Item_ID".
                SQLStarFrom &= " AND " & CType(de.Value, String) & "=" & "Item_ID"
            End While

            If AdditionalWhere <> "" Then
                SQLStarFrom &= " AND (" & AdditionalWhere & ")"
            End If

            If boi.m_ExportSQLWhere <> "" Then
                ' The export filter is expanded through ReplaceSQL before being added, whereas
                ' AdditionalWhere is inserted as given.
                SQLStarFrom &= " AND (" & Application.StartItem.ReplaceSQL(boi.m_ExportSQLWhere, False, Nothing, False) & ")"
            End If

            ' The solution filter applies only when a solution column was found and a solution
            ' GUID was supplied.
            If SolutionPropName <> "" AndAlso SolutionGuid <> "" Then
                SQLStarFrom &= " AND " & "(" & SolutionPropName & "='" & SolutionGuid.Replace("'", "''") & "')"
            End If

            ' Case-insensitive keys let placeholders match regardless of casing. The same
            ' dictionary is written at the end of the stream, so these values travel with the
            ' data.
            Dim replacements As IDictionary = CollectionsUtil.CreateCaseInsensitiveHashtable()
            replacements("Export.SolutionGuid") = SolutionGuid
            replacements("Export.BusinessObject_SolutionGuid") = boi.BusinessSolutionGUID
            replacements("Export.BusinessObject_Guid") = boi.GUID

            ' Only the query that is run gets these replacements; ExportTable writes the
            ' unexpanded SQLStarFrom.
            SQLString = Application.StartItem.ReplaceSQL(SQLStarFrom, True, replacements, False)

            Dim t As Table = GetTable(SQLString)

            ' In new-item mode, each row's ID-to-BOID pair is recorded before ExportTable assigns
            ' new GUIDs.
            If ItemTranslatorInfo IsNot Nothing AndAlso ItemTranslatorInfo.ExportAsNewItems Then
                For i = 0 To t.RowCount - 1
                    ItemTranslatorInfo.ResolveIDToBOID(CType(t.GetValue(i, "Item_ID"), Long)) = CType(t.GetValue(i, "Item_BOID"), Long)
                Next
            End If

            If ItemTranslatorInfo IsNot Nothing Then
                ItemTranslatorInfo.RaiseBeforeExport(t)
            End If
            ' Substring(1) strips the leading comma from the table list, so at least one ID
            ' property on a joined table is required here.
            Me.ExportTable(t, SQLStarFrom, FieldToTableHT, SQLselectPart1.Substring(1), SQLselectPart2, SQLselectPart2BO, SQLselectPart2Guid, bw, replacements, ItemTranslatorInfo)
        Else
            Throw New ArgumentException("Unable to export data for Overviews")
        End If

    End Sub

    Friend Sub ExportTable(ByVal t As Table, ByVal SQLSelect As String, ByVal FieldToTableHT As Hashtable, ByVal TableNames As String, ByVal IDFields As String, ByVal BOIDFields As String, ByVal GuidToIDFields As String, ByVal bw As BinaryWriter, Optional ByVal AdditionalProperties As IDictionary = Nothing, Optional ByVal ItemTranslatorInfo As ItemTranslatorInfo = Nothing)
        ' Written first so a reader of the stream can tell which layout follows.
        Const C_ExportDatabindVersion As Integer = 3

        Dim GuidToIDHT As New Hashtable
        GuidToIDFields = GuidToIDFields.Trim(","c)
        IDFields = IDFields.Trim(","c)
        BOIDFields = BOIDFields.Trim(","c)
        Dim SelectGuidToIDFieldsList As String
        SelectGuidToIDFieldsList = GuidToIDFields
        ' The column list is rebuilt in a fixed order: Item_ID and ID columns, then GUID-reference
        ' columns, Item_BOID, then BOID columns. GuidToIDFieldsListLength counts the leading
        ' row-identity columns, e.g. "Item_ID,Cust_ID" gives 2.
        GuidToIDFields = "Item_ID"
        If IDFields <> "" Then GuidToIDFields &= "," & IDFields
        Dim arrSelectGuidToIDFieldsList As String() = Split(GuidToIDFields, ",")
        Dim GuidToIDFieldsListLength As Integer = arrSelectGuidToIDFieldsList.Length
        If SelectGuidToIDFieldsList <> "" Then GuidToIDFields &= "," & SelectGuidToIDFieldsList
        GuidToIDFields &= "," & "Item_BOID"
        If BOIDFields <> "" Then GuidToIDFields &= "," & BOIDFields
        ' Seeding 0 with an empty GUID keeps zero IDs out of the lookup query.
        GuidToIDHT(CType(0, Long)) = ""
        Dim IsExportAsNewItems As Boolean = ItemTranslatorInfo IsNot Nothing AndAlso ItemTranslatorInfo.ExportAsNewItems
        Dim tGuidToID As New Table
        ''Charge all the item_ID to GUIDS
        Dim arrGuidToIDFields As String() = Split(GuidToIDFields, ",")
        If arrGuidToIDFields.Length > 0 AndAlso GuidToIDFields <> "" Then
            Dim Row As Integer
            Dim Items As New Text.StringBuilder()
            Dim field As Integer
            For field = LBound(arrGuidToIDFields) To UBound(arrGuidToIDFields)
                ' Every listed column must exist in t, and each of its values is read as a Long.
                Dim col As Integer = t.Columns.Column(arrGuidToIDFields(field)).Index
                For Row = 0 To t.RowCount - 1
                    Dim val As Long = CType(t.GetValue(Row, col), Long)
                    If Not GuidToIDHT.ContainsKey(val) Then
                        ' In new-item mode, values from Item_ID and ID columns get freshly
                        ' generated GUIDs. Other values are queued for lookup unless the
                        ' translator already has a replacement for that ID. The ContainsKey check
                        ' means each ID is handled once.
                        If IsExportAsNewItems AndAlso field < GuidToIDFieldsListLength Then
                            Dim newItemGuid As String = System.Guid.NewGuid.ToString
                            ItemTranslatorInfo.AddTranslateIDToNewItemGuid(val, newItemGuid)
                            GuidToIDHT(val) = newItemGuid
                        ElseIf ItemTranslatorInfo Is Nothing OrElse Not ItemTranslatorInfo.ReplaceIDByGuid.ContainsKey(val) Then
                            GuidToIDHT(val) = ""
                            If Items.Length > 0 Then Items.Append(",")
                            Items.Append(CType(val, String))
                        End If
                    End If
                Next
            Next

            If Items.Length <> 0 Then
                ' All queued IDs go into a single IN list; if nothing was queued, tGuidToID stays
                ' an empty Table and is still written below.
                tGuidToID = GetTableNoCacheUpdate("SELECT " & "Item_ID" & ", " & "Item_Guid" & " FROM " & "tbw2Items" & " WHERE " & "Item_ID" & " IN (" & Items.ToString & ")")
            End If

            If ItemTranslatorInfo IsNot Nothing Then
                For Row = 0 To tGuidToID.RowCount - 1
                    Dim id As Long = CType(tGuidToID.GetValue(Row, "Item_ID"), Long)
                    Dim itemGuid As String = CType(tGuidToID.GetValue(Row, "Item_Guid"), String)
                    ' Lets the translator map each looked-up item GUID back to its source ID.
                    ItemTranslatorInfo.ResolveGuidToID(itemGuid) = id
                Next
            End If
        End If
        ' The stream order is: version, table names, select text, ID fields, BOID fields, combined
        ' column list, data table, GUID table, field-map count and pairs, then replacement count
        ' and pairs. A reader must consume them in that order.
        bw.Write(C_ExportDatabindVersion)
        bw.Write(TableNames)
        bw.Write(SQLSelect)
        bw.Write(IDFields)
        bw.Write(BOIDFields)
        bw.Write(GuidToIDFields)
        'Export the table
        t.WriteToBinaryWriter(bw)
        tGuidToID.WriteToBinaryWriter(bw)
        bw.Write(FieldToTableHT.Count)
        Dim enm As IDictionaryEnumerator
        Dim de As DictionaryEntry
        enm = FieldToTableHT.GetEnumerator

        While enm.MoveNext
            de = enm.Current
            ' Appending "" turns a Nothing value into an empty string, so
            ' BinaryWriter.Write(String) never receives Nothing.
            bw.Write(CType(de.Key, String) & "")
            bw.Write(CType(de.Value, String) & "")
        End While

        If AdditionalProperties IsNot Nothing Then
            'Additional replacement
            bw.Write(AdditionalProperties.Count)
            For Each de In AdditionalProperties
                bw.Write(CType(de.Key, String) & "")
                bw.Write(CType(de.Value, String) & "")
            Next
        Else
            ' A zero count keeps the layout the same when no replacements were given.
            bw.Write(0)
        End If
    End Sub

    Private Function GetTableIn(ByVal sqlSelect As String, ByVal arr As String()) As Table
        Dim nbToTake As Integer = 4
        ' The number of batches is the ceiling of arr.Length / 4, e.g. 10 values give 3 batches of
        ' 4, 4 and 2.
        Dim temp((arr.Length + nbToTake - 1) \ nbToTake - 1) As String
        Dim i As Integer

        For i = 0 To temp.GetUpperBound(0)
            Dim start As Integer = i * nbToTake
            ' The end index is capped at the last element, so the final batch takes only the
            ' remaining values.
            Dim [end] As Integer = Math.Min(((i + 1) * nbToTake) - 1, arr.GetUpperBound(0))
            Dim sb As New Text.StringBuilder(nbToTake * 10)
            If i = temp.GetUpperBound(0) Then
                nbToTake = arr.Length Mod nbToTake
            End If
            For j As Integer = start To [end]
                If j <> start Then
                    sb.Append(",")
                End If
                sb.Append(arr(j))
            Next

            Dim current As String = sb.ToString
            ' Every occurrence of the [{ARRAY}] placeholder, matched case-insensitively, is
            ' replaced with the comma-joined batch.
            temp(i) = Replace(sqlSelect, "[{ARRAY}]", current, 1, -1, CompareMethod.Text)
        Next

        Dim arr2 As Table() = GetTablesNoCacheUpdate(temp)

        ' Rows of each later result are appended to the first. Values are copied by column
        ' position, so all batch queries must return the same column layout.
        For i = 1 To temp.GetUpperBound(0)
            Dim n As Integer = arr2(0).RowCount

            arr2(0).Rows.Add(arr2(i).RowCount)

            For row As Integer = 0 To arr2(i).RowCount - 1
                For col As Integer = 0 To arr2(0).Columns.Count - 1
                    arr2(0).SetValue(row + n, col, arr2(i).GetValue(row, col))
                Next
            Next

        Next

        Return arr2(0)

    End Function

End Class
