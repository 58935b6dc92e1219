' Imports queued changes from external database tables into business items. Initialize reads one
' XML map per business-object GUID for this data source into m_ObjectMap, and can also build a
' cache from source key to item ID. SyncToBW2 then takes up to 100 queue rows from
' tbw2DataPumpDBSourceItems and reads the matching source rows. It creates or updates items
' through MapObject, collecting every save and queue deletion in one DBScript that runs at the
' end. ObjectMap builds the SQL that finds existing items by their destination key fields, and
' Initialize must have run, as OnCreate does, before a sync can resolve any map.
Imports OblaTec.BW2Global
Imports System.ServiceProcess
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.BusinessObjects


Namespace PublicObjects

    Public Class DataPump
        Inherits BusinessObjects.BusinessItem
        Implements IDataPump

        ''' <summary>
        ''' Holds the queue rows of the current SyncToBW2 run and is replaced on each run.
        ''' </summary>
        Protected m_dpo As OblaTec.BW2Browser.Tools.Table


        ''' <summary>
        ''' Maps a business-object GUID to its ObjectMap; only Initialize fills it, and SyncToBW2
        ''' reads it through the GUID in each queue row.
        ''' </summary>
        Protected m_ObjectMap As New Hashtable

        ''' <summary>
        ''' One Map element of the XML, where Type selects how MapObject fills the Destination
        ''' property: Direct reads the column named in SourceFields, Const uses Expression as is,
        ''' and SQL fills placeholders in Expression from the comma-separated SourceFields.
        ''' </summary>
        Friend Structure FieldMap
            Dim Destination As String
            Dim SourceFields As String
            Dim Expression As String
            Dim Type As String
        End Structure

        ''' <summary>
        ''' Parsed mapping for one business object. Source and destination key arrays are paired by
        ''' position, so SelectItemsByKey expects them to have equal length and the same order.
        ''' </summary>
        Friend Class ObjectMap
            Public FieldMap As New Hashtable
            Public GUID As String

            Public SourceTableName As String
            Public SourceKeyFields() As String = New String() {}
            Public SourceKeyTypes() As String = New String() {}
            Public DestinationKeyFields() As String = New String() {}

            ''' <summary>
            ''' Maps a source key string, with its parts joined by ';' as in the queue key, to an
            ''' item ID; it is filled only when UseKeyCache is set.
            ''' </summary>
            Public KeyLookup As New Hashtable
            Public UseKeyCache As Boolean
            Public OrigSourceKeyFields As String
            Public OrigDestinationKeyFields As String

            Private m_Portal As Portal

            Public Sub New(ByVal portal As Portal)
                m_Portal = portal
            End Sub

            ''' <summary>
            ''' Builds a query returning Item_ID and Item_BOID of the items whose destination key
            ''' properties equal the given source key parts. The ID and BOID columns come from the
            ''' table of the first key property, and any further table is joined on its ID column
            ''' equal to that first ID column. Example: one STRING key Code with sk = {"O'Neil"}
            ''' gives SELECT &lt;id&gt; AS Item_ID,&lt;boid&gt; AS Item_BOID FROM &lt;table&gt;
            ''' WHERE Code='O''Neil'.
            ''' </summary>
            Public Function SelectItemsByKey(ByVal sk() As String) As String
                Dim sqlSelect As String = "SELECT "
                Dim boi As BusinessObjectInfo = m_Portal.ConfigurationInfo.BusinessObjectInfos.Item(Me.GUID)
                Dim lt As New ArrayList
                Dim sWhere As String = ""
                Dim sourceKey As String

                For i As Integer = 0 To DestinationKeyFields.GetUpperBound(0)
                    Dim Destination As String = DestinationKeyFields(i)
                    Dim pi As PropertyInfo = boi.PropertyInfos.Item(Destination)
                    Dim tbl As String = pi.m_Table
                    If lt.Contains(tbl) = False Then
                        lt.Add(tbl)
                        Dim ti As DatabaseTableInfo = m_Portal.ConfigurationInfo.GetTableInfo(tbl)
                        ' The first distinct table supplies the FROM clause and the join column
                        ' for every later table.
                        If lt.Count = 1 Then
                            sqlSelect &= ti.IDColumn & " AS Item_ID," & ti.BOIDColumn & " AS Item_BOID FROM " & tbl
                            sourceKey = ti.IDColumn
                        Else
                            sqlSelect &= "," & tbl
                            If sWhere <> "" Then
                                sWhere &= " AND "
                            End If
                            sWhere &= ti.IDColumn & "=" & sourceKey
                        End If

                    End If

                    If sWhere <> "" Then
                        sWhere &= " AND "
                    End If
                    sWhere &= Destination & "="
                    ' The key type comes from the source key format. String parts are quoted with
                    ' their single quotes doubled, and any other part must pass IsNumericKey or an
                    ' ArgumentException is thrown.
                    If Me.SourceKeyTypes(i) = "STRING" Then
                        sWhere &= "'" & Replace(sk(i), "'", "''") & "'"
                    Else
                        If Not IsNumericKey(sk(i)) Then
                            Throw New ArgumentException("key value is not numeric: " & sk(i))
                        End If
                        sWhere &= sk(i).Trim()
                    End If
                Next

                Return sqlSelect & " WHERE " & sWhere
            End Function

            ''' <summary>
            ''' Uses the same table and join logic as SelectItemsByKey, but selects the destination
            ''' key columns themselves ahead of Item_ID and Item_BOID, with no value filter, so that
            ''' Initialize can read every existing item's key. When all keys sit in one table, no
            ''' WHERE is added.
            ''' </summary>
            Public Function SelectItems() As String
                Dim sqlSelect As String = "SELECT "
                Dim boi As BusinessObjectInfo = m_Portal.ConfigurationInfo.BusinessObjectInfos.Item(Me.GUID)
                Dim lt As New ArrayList
                Dim sWhere As String = ""
                Dim sourceKey As String


                sqlSelect &= Join(Me.DestinationKeyFields, ",")
                For i As Integer = 0 To DestinationKeyFields.GetUpperBound(0)
                    Dim Destination As String = DestinationKeyFields(i)
                    Dim pi As PropertyInfo = boi.PropertyInfos.Item(Destination)
                    Dim tbl As String = pi.m_Table
                    If lt.Contains(tbl) = False Then
                        lt.Add(tbl)
                        Dim ti As DatabaseTableInfo = m_Portal.ConfigurationInfo.GetTableInfo(tbl)
                        If lt.Count = 1 Then
                            sqlSelect &= "," & ti.IDColumn & " AS Item_ID," & ti.BOIDColumn & " AS Item_BOID FROM " & tbl
                            sourceKey = ti.IDColumn
                        Else
                            sqlSelect &= "," & tbl
                            If sWhere <> "" Then
                                sWhere &= " AND "
                            End If
                            sWhere &= ti.IDColumn & "=" & sourceKey
                        End If

                    End If
                Next

                If sWhere = "" Then
                    Return sqlSelect
                Else
                    Return sqlSelect & " WHERE " & sWhere
                End If

            End Function
        End Class


        Public Sub New()

        End Sub

        ''' <summary>
        ''' Accepts invariant-culture decimals with surrounding whitespace, a sign and a decimal
        ''' point, so " -12.5 " passes while "1,000", "1e3" and Nothing do not.
        ''' </summary>
        Private Shared Function IsNumericKey(ByVal value As String) As Boolean
            If value Is Nothing Then Return False
            Dim d As Decimal
            Return Decimal.TryParse(value, System.Globalization.NumberStyles.AllowLeadingWhite Or System.Globalization.NumberStyles.AllowTrailingWhite Or System.Globalization.NumberStyles.AllowLeadingSign Or System.Globalization.NumberStyles.AllowDecimalPoint, System.Globalization.CultureInfo.InvariantCulture, d)
        End Function

        ''' <summary>
        ''' Reads DataPumpMapObject XML. Each header value is read in its own Try, so a missing node
        ''' leaves that member at its default (empty key arrays, UseKeyCache False) instead of
        ''' failing the whole map. A Map element missing an attribute, or two Map elements with the
        ''' same Destination, still throws.
        ''' </summary>
        Friend Shared Function ParseMapObject(ByVal portal As Portal, ByVal xmls As String) As ObjectMap
            Dim xml As New System.Xml.XmlDocument
            xml.LoadXml(xmls)

            Dim OM As New ObjectMap(portal)


            Try
                OM.GUID = xml.SelectSingleNode("DataPumpMapObject/Destination/BusinessObjectGuid").InnerText
                OM.SourceTableName = xml.SelectSingleNode("DataPumpMapObject/Source/TableName").InnerText
            Catch
            End Try

            For Each node As System.Xml.XmlElement In xml.GetElementsByTagName("Map")
                Dim Destination As String = node.Attributes("Destination").Value
                Dim fMap As New FieldMap
                fMap.Destination = Destination
                fMap.Expression = node.Attributes("Expression").Value
                fMap.SourceFields = node.Attributes("Fields").Value
                fMap.Type = node.Attributes("Type").Value
                OM.FieldMap.Add(Destination, fMap)
            Next

            Try
                OM.OrigSourceKeyFields = xml.SelectSingleNode("DataPumpMapObject/Source/KeyFormat").InnerText
                ' Key format example: "'Code';Nr" gives SourceKeyFields {Code, Nr} and
                ' SourceKeyTypes {STRING, ""}; quotes around a field mark it as a string key and
                ' are stripped.
                Dim flds() As String = Split(OM.OrigSourceKeyFields, ";")
                Dim types(flds.GetUpperBound(0)) As String
                For i As Integer = 0 To flds.GetUpperBound(0)
                    If flds(i).StartsWith("'") AndAlso flds(i).EndsWith("'") Then
                        flds(i) = flds(i).Trim("'".ToCharArray)
                        types(i) = "STRING"
                    Else
                        types(i) = ""
                    End If
                Next
                OM.SourceKeyFields = flds
                OM.SourceKeyTypes = types
            Catch
            End Try

            Try
                OM.OrigDestinationKeyFields = xml.SelectSingleNode("DataPumpMapObject/Destination/KeyFormat").InnerText
                OM.DestinationKeyFields = Split(OM.OrigDestinationKeyFields, ";")
            Catch
            End Try
            Try
                ' The String to Boolean conversion is implicit, so "True" and "False" work, while
                ' any other text throws here and leaves the cache off.
                OM.UseKeyCache = xml.SelectSingleNode("DataPumpMapObject/UseKeyCache").InnerText
            Catch
            End Try


            Return OM
        End Function

        ''' <summary>
        ''' Rebuilds m_ObjectMap from the map rows stored for this data source, and an item with ID
        ''' 0 ends with an empty map. The source table name and GUID from the table row overwrite
        ''' the values taken from the XML.
        ''' </summary>
        Public Sub Initialize()
            m_ObjectMap.Clear()
            If ID = 0 Then Return
            Dim t As OblaTec.BW2Browser.Tools.Table = GetTable("SELECT * FROM tbw2DataPumpMapObjects WHERE DataPumpMapObject_DataSource_ID=" & ID)
            For i As Integer = 0 To t.RowCount - 1
                Dim om As ObjectMap = ParseMapObject(Portal, t.GetValue(i, "DataPumpMapObject_MapXML"))
                om.SourceTableName = t.GetValue(i, "DataPumpMapObject_SourceTableName")
                om.GUID = t.GetValue(i, "DataPumpMapObject_BusinessObjectGuid")
                ' Hashtable.Add throws if two rows carry the same GUID.
                m_ObjectMap.Add(om.GUID, om)

                ' The cache is built in two passes. First each existing item's destination key
                ' values are joined with ';' and mapped to its Item_ID. Then each source row's
                ' key, joined the same way, is kept only if an item with that key exists. Example:
                ' an item with Code A7 and ID 42 and a source row with Code A7 give
                ' KeyLookup("A7") = 42.
                If om.UseKeyCache Then
                    Dim ht As New Hashtable
                    Dim t2 As OblaTec.BW2Browser.Tools.Table = Me.GetTable(om.SelectItems)

                    ' Column positions are looked up once so that the row loop can read by index.
                    Dim si(om.DestinationKeyFields.GetUpperBound(0)) As Integer
                    For j As Integer = 0 To om.DestinationKeyFields.GetUpperBound(0)
                        si(j) = t2.Columns.Column(om.DestinationKeyFields(j)).Index
                    Next

                    For j As Integer = 0 To t2.RowCount - 1
                        Dim key As String = ""
                        For k As Integer = 0 To om.DestinationKeyFields.GetUpperBound(0)
                            If k > 0 Then key &= ";"
                            key &= t2.GetValue(j, si(k))
                        Next
                        ht(key) = CLng(t2.GetValue(j, "Item_ID"))
                    Next

                    ' Source key columns are selected in key order, so column k matches
                    ' SourceKeyFields(k).
                    Dim t3 As OblaTec.BW2Browser.Tools.Table = Me.GetTable("SELECT " & Join(om.SourceKeyFields, ",") & " FROM " & om.SourceTableName)
                    For j As Integer = 0 To t3.RowCount - 1
                        Dim key As String = ""
                        For k As Integer = 0 To om.SourceKeyFields.GetUpperBound(0)
                            If k > 0 Then key &= ";"
                            key &= t3.GetValue(j, k)
                        Next
                        If ht.ContainsKey(key) Then
                            om.KeyLookup(key) = ht(key)
                        End If
                    Next
                    Console.WriteLine("Cached items for " & om.SourceTableName & " = " & om.KeyLookup.Count & " " & t3.RowCount & " " & t2.RowCount)
                End If
            Next
        End Sub

        <BusinessObjects.CallableAction(BusinessObjects.CallableActionMode.None)> _
        Public Sub SyncToBW2() Implements IDataPump.SyncToCYRIVO

            ' Handles at most 100 queued rows per call; any remaining rows wait for the next call.
            m_dpo = GetTable("SELECT TOP 100 * FROM tbw2DataPumpDBSourceItems")


            If m_dpo.RowCount = 0 Then
                Return
            End If

            Dim dbs As OblaTec.BW2Browser.Database.DBScript = Portal.CreateDBScript
            ' All saves and queue deletions are added to this script and run together by
            ' dbs.Execute at the end.
            dbs.AddBeginTransaction()
            dbs.AddCommitAllTransactionsOnExecute()
            Dim ht As New Hashtable

            SetProgress("Importing")
            For i As Integer = 0 To m_dpo.RowCount - 1

                Dim key As String = m_dpo.GetValue(i, "DataPumpDBSource_Key")
                Dim stbl As String = m_dpo.GetValue(i, "DataPumpDBSource_Table")
                Dim action As String = m_dpo.GetValue(i, "DataPumpDBSource_Action")
                Dim guid As String = m_dpo.GetValue(i, "DataPumpDBSource_BOGuid")
                ' The handled row leaves the queue in the same transaction as its import.
                dbs.AddSQL("DELETE TOP (1) FROM tbw2DataPumpDBSourceItems WHERE DataPumpDBSource_Key = @1 AND DataPumpDBSource_Table = @2 AND DataPumpDBSource_Action = @3 AND DataPumpDBSource_BOGuid = @4", key, stbl, action, guid)

                ' Reports progress as a fraction; for example, row 25 of 100 reports 0.25, since
                ' VB '/' yields a Double.
                SetProgress(i / (m_dpo.RowCount))

                Dim om As ObjectMap = m_ObjectMap.Item(guid)

                Dim sWhere As String
                sWhere = "SELECT * FROM " & om.SourceTableName & " WHERE "

                ' A key whose part count differs from the map's key format, or whose non-string
                ' part is not numeric, is skipped. Its DELETE is already in the script, so it
                ' still leaves the queue.
                Dim flds() As String = Split(key, ";")
                If flds.Length <> om.SourceKeyFields.Length Then
                    Continue For
                End If

                Dim keyIsValid As Boolean = True
                For j As Integer = 0 To flds.GetUpperBound(0)
                    If om.SourceKeyTypes(j) <> "STRING" AndAlso Not IsNumericKey(flds(j)) Then
                        keyIsValid = False
                    End If
                Next
                If Not keyIsValid Then
                    Continue For
                End If

                ' Builds the WHERE clause with the same quoting as SelectItemsByKey; numeric parts
                ' were already checked above.
                For j As Integer = 0 To flds.GetUpperBound(0)
                    If j > 0 Then
                        sWhere &= " AND "
                    End If
                    sWhere &= om.SourceKeyFields(j) & "="
                    Dim typ As String = om.SourceKeyTypes(j)
                    Select Case typ
                        Case "STRING"
                            sWhere &= "'" & Replace(flds(j), "'", "''") & "'"
                        Case Else
                            sWhere &= flds(j).Trim()
                    End Select


                Next

                Dim tbl As OblaTec.BW2Browser.Tools.Table = GetTable(sWhere)
                ' Every matching source row is applied, and CREATE makes one new item per row. Any
                ' other action value only removes the queue row.
                For j As Integer = 0 To tbl.RowCount - 1
                    tbl.CurrentRowIndex = j
                    Select Case action
                        Case "CREATE"
                            Dim bi As BusinessObjects.BusinessItem = CreateItem(guid, True)
                            MapObject(om, bi, tbl)
                            bi.SaveAndCloseToDBScript(dbs, False)
                        Case "UPDATE"
                            Dim itemWasFound As Boolean = False

                            ' A key absent from KeyLookup yields Nothing, which converts to 0, so
                            ' a cache miss falls through to the database lookup below.
                            If om.UseKeyCache Then
                                Dim idx As Long = om.KeyLookup(key)
                                If idx <> 0 Then
                                    Dim bi As BusinessObjects.BusinessItem = OpenItem(idx, BusinessObjects.BusinessItem.OpenStyle.Normal, boi:=Nothing)
                                    MapObject(om, bi, tbl)
                                    bi.SaveAndCloseToDBScript(dbs, False)
                                    itemWasFound = True
                                End If
                            End If

                            If itemWasFound = False Then
                                ' Every item whose destination key matches is updated, and if none
                                ' is found nothing changes.
                                Dim tbl2 As Tools.Table = GetTable(om.SelectItemsByKey(flds))
                                For k As Integer = 0 To tbl2.RowCount - 1

                                    Dim bi As BusinessObjects.BusinessItem = OpenItem(CLng(tbl2.GetValue(k, "Item_ID")), CLng(tbl2.GetValue(k, "Item_BOID")), BusinessObjects.BusinessItem.OpenStyle.Normal)
                                    MapObject(om, bi, tbl)
                                    bi.SaveAndCloseToDBScript(dbs, False)
                                Next
                            End If
                    End Select
                Next
            Next

            SetProgress("Executing")
            dbs.Execute()
            SetProgress("")
        End Sub

        ''' <summary>
        ''' Copies the current row of t, which the caller sets through CurrentRowIndex, into bi's
        ''' properties, one field map at a time in Hashtable order. For SQL maps, each [{Column}]
        ''' placeholder is matched without regard to case and replaced by that column's value as
        ''' given by GetValueSQL, and GetSQLValue then runs the resulting statement; an example is
        ''' "SELECT ID FROM X WHERE Code=[{Code}]" with Fields "Code". A Type other than Direct,
        ''' Const or SQL assigns Nothing.
        ''' </summary>
        Private Sub MapObject(ByVal om As ObjectMap, ByVal bi As BusinessObjects.BusinessItem, ByVal t As OblaTec.BW2Browser.Tools.Table)

            For Each fm As FieldMap In om.FieldMap.Values
                Dim val As Object
                If fm.Type = "Direct" Then
                    val = t.GetValue(fm.SourceFields)
                ElseIf fm.Type = "Const" Then
                    val = fm.Expression
                ElseIf fm.Type = "SQL" Then
                    Dim ra() As String = Split(fm.SourceFields, ",")
                    Dim s As String = fm.Expression
                    For Each a As String In ra
                        s = Replace(s, "[{" & a & "}]", t.GetValueSQL(t.CurrentRowIndex, t.Columns.Column(a).Index, True), 1, -1, CompareMethod.Text)
                    Next
                    val = GetSQLValue(s)
                End If
                bi.Properties.Item(fm.Destination).Value = val
            Next
        End Sub

        <BusinessObjects.CallableAction(BusinessObjects.CallableActionMode.None)> _
        Public Sub SyncFromBW2() Implements IDataPump.SyncFromCYRIVO

        End Sub


        ''' <summary>
        ''' Loads the maps as soon as the item is created so that SyncToBW2 can resolve them.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            Initialize()
        End Sub

    End Class

End Namespace
