' Builds and runs the SQL that refreshes the in-memory item cache for each business object type,
' and walks copy-item references for copying. DownloadBusinessObjectCache assembles one DBScript
' for a batch of business object IDs. For each ID it calls GetCacheUpdates, which appends one
' SELECT under the key "cp_" & index and returns a CacheUpdateStruct mapping result columns to
' cache value slots. ProcessCacheUpdates later reads one table by the same key with that struct
' and turns each row into a Cache.CacheItem. CollectCopyItem recursively gathers an item and every
' item that references it through copy-item properties, checking read permission on each.
Imports System.Data.SqlClient
Imports System.Threading
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports TooltipComponent
Imports Nortavex.ObjectModel
Imports Nortavex.Shared

Partial Public Class Portal
    Implements IDisposable

#Region "State"

#End Region

#Region "CacheUpdate"

    ''' <summary>
    ''' Depth-first walk: coll is the visited set mapping item ID to its BusinessObjectInfo, and
    ''' IDlist receives one Dependency(parentID, id) per collected item. A child's entry is added
    ''' before its referrer's, because the recursive calls run inside the Try and each entry is
    ''' written in the Finally. Missing read permission throws before the ID is marked visited.
    ''' </summary>
    Private Sub CollectCopyItem(ByVal parentID As Long, ByVal id As Long, ByVal boi As BusinessObjectInfo, ByVal coll As Hashtable, ByVal IDlist As ArrayList)
        ' If this ID is already collected we don't need to collect it again because all it's dependencies have already been
        ' checked
        If Not coll.ContainsKey(id) Then

            ' Check read permission
            If Not User.HasPermission(boi.SecurityGroupGUID, ItemPermission.ReadItemPermission, boi, id, Nothing) Then Throw New BW2SecurityException("no read permission", New PelriVexException("no read permission", New Portal.Dependency(boi.ID, 0L)))

            ' Add this ID
            coll.Add(id, boi)

            ' The Finally records the dependency on every exit path, including the early Returns
            ' below and an exception from a nested call.
            Try

                ' Get dependencies
                Dim bois As ArrayList = ConfigurationInfo.BusinessObjectInfos.GetDependencies(boi.GUID)
                Dim NeedToCheckCopyItemProperties As Boolean

                ' Returning here still runs the Finally, so a type with no dependent types is
                ' recorded as a leaf.
                If (bois.Count = 0 AndAlso NeedToCheckCopyItemProperties = False) Then Return

                Dim i As Integer
                Dim rs As ResultSet
                Dim pis As New ArrayList
                Dim cpis As PropertyInfos
                Dim pi As PropertyInfo
                Dim CopyItemCount As Integer

                ' Retrieve properties and execute scripts
                Using dbs As New DBScript(Me)
                    CopyItemCount = 0

                    For Each depBoi As BusinessObjectInfo In bois
                        cpis = depBoi.PropertyInfos

                        ' Add all the select statements
                        For i = 0 To cpis.Count - 1
                            pi = cpis.Item(i)

                            ' Only properties of dependent types marked CopyItem whose browse
                            ' target lies in this item's business object hierarchy can point back
                            ' at the current item.
                            If pi.m_CopyType = PropertyInfo.CopyTypeEnum.CopyItem Then
                                ' Test if cpiv.m_BrowseGUID is in the hierarchy of the current bo
                                If IsInBOGroup(pi.m_BrowseGUID, boi) = True Then
                                    pis.Add(pi)

                                    Dim nesql As String
                                    Dim di As DatabaseTableInfo

                                    di = Me.ConfigurationInfo.GetTableInfo(pi.m_Table)

                                    ' GUID-typed properties store the referenced item's Item_Guid,
                                    ' so tbw2Items is joined to match on Item_ID. Other properties
                                    ' hold the numeric ID and are compared directly.
                                    If pi.m_DataType = BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tGUID Then
                                        nesql = "SELECT " & di.IDColumn & ", " & di.BOIDColumn & " FROM " & pi.m_Table & " INNER JOIN tbw2Items ON Item_Guid = " & pi.m_Name & " WHERE Item_ID = " & id
                                    Else
                                        nesql = "SELECT " & di.IDColumn & ", " & di.BOIDColumn & " FROM " & pi.m_Table & " WHERE " & pi.m_Name & " = " & id
                                    End If

                                    ' The key is the 1-based position in pis, matching the later
                                    ' GetTable(i) loop. For example, the third matching property
                                    ' is added under key 3 and read back with rs.GetTable(3).
                                    dbs.AddSelect(pis.Count, nesql)

                                End If
                            End If
                        Next

                    Next

                    ' When no property matched there is nothing to execute; the Finally still
                    ' records this item.
                    If pis.Count = 0 AndAlso CopyItemCount = 0 Then Return

                    ' Execute the scripts
                    rs = dbs.Execute()
                End Using

                ' Add the copyitem dependencies
                For i = 1 To pis.Count
                    Dim t As Table

                    ' Each table holds the referencing rows for one matched property, in the order
                    ' the statements were added.
                    t = rs.GetTable(i)

                    If Not t Is Nothing Then
                        If t.RowCount > 0 Then
                            Dim j As Integer

                            For j = 0 To t.RowCount - 1
                                Dim oid As Long
                                Dim bid As Long

                                ' Column 0 is the table's ID column and column 1 its BOID column,
                                ' as selected above. The BOID selects the BusinessObjectInfo
                                ' passed to the recursion.
                                oid = t.GetValue(j, 0)
                                bid = t.GetValue(j, 1)

                                ' Skipping visited IDs stops cycles between items that reference
                                ' each other. The recursive call repeats the same check.
                                If coll.ContainsKey(oid) = False Then
                                    CollectCopyItem(parentID, oid, ConfigurationInfo.BusinessObjectInfos.Item(bid), coll, IDlist)
                                End If
                            Next

                        End If
                    End If
                Next

            Finally
                ' parentID is passed unchanged through every level, so every entry pairs the root
                ' with one collected ID.
                IDlist.Add(New Dependency(parentID, id))
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when the type caches no properties (its entries are also evicted), when it
    ''' is invalid, or when no property resolved to a table. Otherwise it appends one SELECT under
    ''' reqId and returns the column-to-slot mapping.
    ''' </summary>
    Private Function GetCacheUpdates(ByVal reqId As String, ByVal dbs As DBScript, ByVal boi As BusinessObjectInfo, ByVal where As String) As CacheUpdateStruct
        If boi.CachedProperties = "" Then
            ' No Caching requested
            Me.Cache.RemoveByBOID(boi.ID)
            Return Nothing
        End If

        If boi.Invalid = True Then Return Nothing

        Dim i As Integer
        Dim j As Integer
        Dim sql, tbn As String
        Dim htable As New Hashtable
        Dim cp As String = ""
        Dim tables As New Hashtable
        Dim props() As String
        Dim propsIX(-1) As Integer
        Dim propsIArray As New ArrayList
        Dim cus As New CacheUpdateStruct


        ' CachedProperties is semicolon-separated. Position i becomes the slot index in each cache
        ' item's value array, whichever branch handles it.
        props = boi.CachedProperties.Split(";".ToCharArray)
        ReDim propsIX(props.GetUpperBound(0))

        For i = 0 To props.GetUpperBound(0)

            ' A "[{currentlanguage}]" suffix expands into per-language columns. For example,
            ' "Title[{currentlanguage}]" gives sourceTableName "Title", and a first language of 3
            ' gives bsp "Title03".
            If props(i).EndsWith("[{currentlanguage}]", StringComparison.InvariantCultureIgnoreCase) Then
                Dim sourceTableName As String
                Dim bsp As String

                sourceTableName = props(i).Substring(0, props(i).Length - "[{currentlanguage}]".Length)
                If sourceTableName.StartsWith("stream_stream", StringComparison.InvariantCultureIgnoreCase) Then

                    Dim fieldName As String
                    ' The first 14 characters name the stream column and everything after position
                    ' 15 is the property inside the stream. For example, "stream_stream1.Caption"
                    ' gives field "stream_stream1" and property "Caption".
                    fieldName = props(i).Substring(0, 14)

                    cp = "tbw2Streams"
                    tables(cp) = cp

                    ' One stream property per user language is mapped to the same slot i.
                    ' ProcessCacheUpdates keeps the first non-empty value, so languages earlier in
                    ' the user's list win.
                    For j = 0 To User.LanguagesCount - 1
                        bsp = sourceTableName.Substring(15) & Format(User(j), "00")
                        cus.AddStreamField(cp & "." & fieldName, bsp, i)
                    Next

                Else

                    ' Non-stream language properties use a caption expression from GetLanguageSQL.
                    ' They are registered only when the property for the user's first language
                    ' exists on this type.
                    Dim sql2 As String = Me.GetLanguageSQL(sourceTableName, User.m_Languages, "", "", 0, boi)

                    bsp = sourceTableName & Format(User.m_Languages(0), "00")

                    If boi.PropertyInfos.KeyExists(bsp) Then

                        cp = boi.PropertyInfos(bsp).m_Table
                        tables(cp) = cp

                        cus.AddCaptionField(bsp, sql2, i)

                    End If
                End If

            ElseIf props(i).StartsWith("stream_stream", StringComparison.InvariantCultureIgnoreCase) Then
                Dim bsp As String
                Dim fieldName As String
                fieldName = props(i).Substring(0, 14)
                bsp = props(i).Substring(15)

                cp = "tbw2Streams"
                tables(cp) = cp

                cus.AddStreamField(cp & "." & fieldName, bsp, i)

            ElseIf props(i).StartsWith("Item_") AndAlso Split(props(i), "_").Length = 2 Then

                ' Only names with exactly one underscore, such as "Item_Guid", are treated as base
                ' tbw2Items columns. "Item_A_B" falls through to the property lookup.
                cp = "tbw2Items"
                tables(cp) = cp

                cus.AddField(cp & "." & props(i), i)

            Else

                Try

                    Dim pi As PropertyInfo
                    pi = boi.PropertyInfos(props(i))

                    If pi Is Nothing Then
                        Trace.Log(props(i) & " is unknown.", Me)

                    ElseIf ConfigurationInfo(pi.m_Table, props(i)) Then

                        ' The column is queried only when the configuration check for this table
                        ' and property succeeds. Otherwise an empty field keeps the slot.
                        cp = pi.m_Table
                        tables(cp) = cp
                        cus.AddField(cp & "." & props(i), i)


                    Else

                        Trace.Log(props(i) & " is unknown. Adding empty field for " & boi.CurrentCaption & " (" & boi.Code & ") " & boi.GUID, Me)

                        ' A history entry is raised only for solution developers, and any failure
                        ' is swallowed so reporting never stops the cache query from being built.
                        Try
                            If User.IsSolutionDeveloper = True Then
                                Me.Application.StartItem?.Host?.AddHistoryEntry("UnknownField_" & boi.GUID, "Unknown Field " & props(i) & " in Cache Definition of " & boi.CurrentCaption, boi.PictureKey, boi.ID, "", True, 0, 0L)
                            End If
                        Catch
                        End Try

                        ' Empty fields keep slot i reserved so later positions stay aligned with
                        ' CachedProperties.
                        cus.AddEmptyField(props(i), i)

                    End If

                Catch ex As System.Exception
                    Trace.Log(props(i) & " is unknown in " & boi.CurrentCaption & ". Adding empty field.", Me)

                    cus.AddEmptyField(props(i), i)

                End Try
            End If

        Next

        ' cp holds the table of the last resolved property and becomes the driving table of the
        ' query. When nothing resolved there is no query.
        If cp = "" Then
            Return Nothing
        End If

        Dim cpin, idx As String
        cpin = cp
        ' The driving table's ID is selected first. ProcessCacheUpdates reads it as the item ID
        ' from column 0 and maps the real fields from column 1 onward.
        idx = cpin & "." & boi.Portal.ConfigurationInfo.GetTableInfo(cpin).IDColumn
        sql = "SELECT " & idx & ", " & Join(cus.RealFields, ", ") &
        " FROM " & cpin & " "

        ' Every other table is inner-joined on its own ID column equal to the driving ID, so rows
        ' appear only where an item exists in all of the tables.
        If tables.Count > 1 Then
            Dim de As DictionaryEntry


            For Each de In tables
                If CStr(de.Key) <> cpin Then
                    Dim adi As DatabaseTableInfo
                    adi = boi.Portal.ConfigurationInfo.GetTableInfo(CStr(de.Key))

                    sql &= "INNER JOIN " & CStr(de.Key) & " ON " & idx & " = " & CStr(de.Key) & "." & adi.IDColumn & " "
                End If
            Next
        End If
        Dim gw As String
        ' Restricts rows to this business object type. A non-empty where also limits rows to items
        ' listed in tbw2CacheUpdates for this type that satisfy that condition.
        gw = "( " & cpin & "." & boi.Portal.ConfigurationInfo.GetTableInfo(cpin).BOIDColumn & " = " & boi.ID & " )"
        If where <> "" Then
            gw &= " AND ( " & idx & " IN ( SELECT CacheUpdate_Item_ID FROM tbw2CacheUpdates WHERE CacheUpdate_Item_BOID=" & boi.ID & " AND " & where & " ) )"
        End If

        ' The type's own cache filter is ANDed in, and both parts are parenthesised so OR clauses
        ' inside them stay grouped.
        If boi.m_CacheFilter <> "" Then
            sql = sql & " WHERE ( " & gw & " ) AND ( " & boi.m_CacheFilter & " ) "
        Else
            sql = sql & " WHERE " & gw
        End If

        ' The BOID placeholder is substituted first. ReplaceSql then receives Item_BOID set to
        ' this type and Item_ID set to "0" as substitution values.
        sql = Replace(sql, "[{BOID}]", CStr(boi.ID))

        Dim nsqlref As IDictionary = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
        nsqlref("Item_BOID") = CStr(boi.ID)
        nsqlref("Item_ID") = "0"
        sql = Me.Application.StartItem.ReplaceSql(sql, True, nsqlref, False)

        ' The result table is stored under reqId; the caller must read it with the same key and
        ' the returned struct.
        dbs.AddSelect(reqId, sql)
        Return cus
    End Function

    ''' <summary>
    ''' Each row of table reqId becomes a CacheItem with cus.fc value slots and is added to m_Cache.
    ''' Its ID and BOID are appended to pendingIds and pendingBOIDs at the same index.
    ''' NeedUserUpdate is only ever set to True here, never cleared.
    ''' </summary>
    Private Sub ProcessCacheUpdates(ByVal cus As CacheUpdateStruct, ByVal reqId As String, ByVal rs As ResultSet, ByVal boi As BusinessObjectInfo, ByVal guidField As Integer, ByRef NeedUserUpdate As Boolean, ByVal pendingIds As ArrayList, ByVal pendingBOIDs As ArrayList)
        Dim t As Table

        t = rs.GetTable(reqId)

        If Not t Is Nothing Then
            Dim i0 As Integer
            Dim i As Integer
            Dim k As Integer
            Dim id As Long
            Dim values As Object
            Dim ci As Cache.CacheItem
            Dim pos As Integer

            ' Loop on the rows
            k = t.RowCount

            ' In order to endure cache updates with one column (int the tests f.i.)
            Dim NbColumn As Integer = t.Columns.Count - 1
            ' Column 0 is the ID and columns 1 to NbColumn carry values. A one-column table
            ' therefore yields items that hold only their ID.
            For i0 = 0 To k - 1

                ' Get the ID
                id = t.GetValue(i0, 0)

                ' Add proper Item
                ci = New Cache.CacheItem With {
                    .Values = New String(cus.fc - 1) {},
                    .ID = id,
                    .BOID = boi.ID
                }

                ' Loop on the columns
                For i = 1 To NbColumn

                    ' Get the value and ...
                    values = t.GetValue(i0, i)

                    ' A byte array is a stream column. It is decoded into a table, and the
                    ' property names and slots registered for that column by AddStreamField are
                    ' read from its first row.
                    If TypeOf values Is Byte() Then
                        Dim props As ArrayList = CType(cus.field_props(cus.real_fields(i - 1)), ArrayList)
                        Dim propsIX As ArrayList = CType(cus.field_propsix(cus.real_fields(i - 1)), ArrayList)
                        Dim st As Table
                        Dim v As Object
                        Dim ni As Integer

                        st = BusinessStreamProperties.GetTable(CType(values, Byte()))
                        For j As Integer = 0 To props.Count - 1

                            ni = CInt(propsIX(j))
                            Dim colname As String = CType(props(j), String)
                            Try
                                ' A missing column or a decode failure writes "" only when the
                                ' slot is still Nothing, so a value already taken from another
                                ' language column survives.
                                If st.Columns(colname) = True Then
                                    v = st.GetValue(0, colname)
                                    ' Take value only if not already set
                                    If ci.Values(ni) Is Nothing OrElse ci.Values(ni) = "" Then
                                        ci.Values(ni) = v.ToString
                                    End If
                                Else
                                    If ci.Values(ni) Is Nothing Then
                                        ci.Values(ni) = ""
                                    End If
                                End If
                            Catch
                                If ci.Values(ni) Is Nothing Then
                                    ci.Values(ni) = ""
                                End If
                            End Try
                        Next

                    Else

                        ' i - 1 skips the ID column. For example, result column 3 maps through the
                        ' struct's third real field (index 2).
                        pos = cus(i - 1)

                        ' Take value only if not already set
                        If ci.Values(pos) Is Nothing OrElse ci.Values(pos) = "" Then

                            If values Is Nothing Then
                                ci.Values(pos) = ""

                            ElseIf TypeOf values Is Boolean Then
                                ' Booleans are stored as "1" or "0".
                                ci.Values(pos) = CType(IIf(CBool(values), "1", "0"), String)

                            ElseIf TypeOf values Is Date Then

                                ' The default Date becomes "". Other dates use the fixed
                                ' "yyyy-MM-dd HH:mm:ss" form, independent of culture.
                                If CDate(values) = Nothing Then
                                    ci.Values(pos) = ""
                                Else
                                    ci.Values(pos) = CDate(values).ToString("yyyy-MM-dd HH:mm:ss")
                                End If

                            Else

                                ci.Values(pos) = values.ToString
                            End If

                        End If
                    End If
                Next

                ' The pending lists grow in step with the cache, one entry per row.
                m_Cache.AddInternal(ci)
                pendingIds.Add(ci.ID)
                pendingBOIDs.Add(boi.ID)

                ' If user updated, Update the Portal user
                If ci.ID = User.ID Then
                    NeedUserUpdate = True
                End If
            Next

        End If

    End Sub

    ''' <summary>
    ''' Builds and executes one script for items(start) to items(start + count - 1) and fills the
    ''' matching cus slots. Slots stay Nothing for unknown types or when GetCacheUpdates fails or
    ''' returns Nothing. A BW2Exception triggers HandleIOProblem and a full rebuild of the script.
    ''' The loop ends only by returning a result or by another exception propagating.
    ''' </summary>
    Private Function DownloadBusinessObjectCache(ByVal cus As IList(Of CacheUpdateStruct), ByVal items() As Long, ByVal start As Integer, ByVal count As Integer, ByVal where As String,
                                                 ByVal cacheVersion As Long, ByVal MaxMutationID As Long,
                                                 ByRef needBOUpdate As Boolean, ByRef needUserUpdate As Boolean, ByVal compressResponse As Boolean) As ResultSet

        While True
            Try
                Using dbs As New DBScript(Me)

                    ' The extra timeout grows with the full items array, not the batch. For
                    ' example, 5 items add 10000 + 5 * 60000 = 310000.
                    dbs.Timeout += 10000 + items.Length * 60000
                    dbs.AddCommandTimeout(600000)
                    dbs.CompressResponse = compressResponse

                    ' Version queries are added only for the first batch.
                    If start = 0 Then
                        ' maxVersion must be added before deletedItems, whose placeholder refers
                        ' to that result set in the same script.
                        If MaxMutationID = -1 Then
                            dbs.AddSelect("maxVersion", "SELECT MAX(CacheUpdate_ID) AS MaxMutID FROM tbw2CacheUpdates")
                        End If

                        ' deletedItems returns entries of mutation type 2 above cacheVersion, up
                        ' to the maximum. For example, cacheVersion 100 and MaxMutationID 150
                        ' select IDs 101 to 150.
                        If cacheVersion <> -1 Then

                            Dim sql As String = "SELECT CacheUpdate_Item_ID, CacheUpdate_Item_BOID FROM tbw2CacheUpdates"
                            sql &= " WHERE ( CacheUpdate_ID > " & cacheVersion & " )"
                            If MaxMutationID = -1 Then
                                sql &= " AND ( CacheUpdate_ID <= [{ResultSet.maxVersion.MaxMutID}] )"
                            Else
                                sql &= " AND ( CacheUpdate_ID <= " & CStr(MaxMutationID) & " )"
                            End If
                            sql &= " AND CacheUpdate_MutationType = 2"

                            dbs.AddSelect("deletedItems", sql)

                        End If

                    End If

                    ' Math.Min clamps the last batch. For example, with 10 items, start 8 and
                    ' count 5, only indexes 8 and 9 are processed.
                    For i As Integer = start To Math.Min(items.Length - 1, start + count - 1)

                        ' The slot is cleared first so that any skip or failure below leaves
                        ' Nothing rather than a struct from an earlier attempt.
                        cus(i) = Nothing

                        Dim boiID As Long
                        Dim boi As BusinessObjectInfo

                        boiID = items(i)
                        If boiID = 0 Then
                            Debug.WriteLine("BOID not found")
                        End If
                        boi = Nothing
                        If Me.ConfigurationInfo.BusinessObjectInfos.Exists(boiID) = True Then

                            boi = Me.ConfigurationInfo.BusinessObjectInfos(boiID)

                            If IsSecurityRelevant(boi) = True Then needUserUpdate = True

                            ' Check for the Portal own BusinessObjects and Fields
                            Select Case boi.GUID
                                ' Each listed GUID sets needBOUpdate, needUserUpdate or both.
                                ' GUIDs that are not listed change neither flag here.
                                Case "6757bd16-bb73-4418-96b9-0371e087edee"
                                    needBOUpdate = True
                                    needUserUpdate = True

                                Case "fdd6c153-1360-46b2-b4cf-6d31648c4f6c"
                                    needBOUpdate = True

                                Case "957f6f11-c47e-4237-aab4-8cf31318fd22"
                                    needBOUpdate = True

                                Case "3231470f-6b50-41a5-827b-26280d49c25d"
                                    needBOUpdate = True

                                Case "36c4a51a-a5ca-42df-beea-e36eb787b30e", "8c3adf7f-389e-4833-8da8-2821735f367e"
                                    needBOUpdate = True

                                Case "667ccc9e-fa23-4c67-9a15-207d7dd111ed"
                                    needBOUpdate = True

                                Case "1c642167-1e80-4a0f-8524-7ddbf81bb0df"
                                    needUserUpdate = True

                                Case "a70bf5a4-710c-4016-9b09-f196892dbc53"
                                    needUserUpdate = True

                                Case "5f78a63b-a24e-45a2-9835-aeada917f64e"
                                    needUserUpdate = True
                            End Select

                            ' Add SQL
                            Try
                                ' Exceptions are swallowed so one faulty type leaves its slot
                                ' Nothing without aborting the batch.
                                cus(i) = Me.GetCacheUpdates("cp_" & i, dbs, boi, where)
                            Catch
                            End Try
                        Else
                            tsCacheUpdate.TraceEvent(TraceEventType.Error, 1, "BOID unknown in UpdateCache: {0}", boiID)
                        End If

                    Next

                    ' Automatic cache updating is turned off for this script before it runs.
                    ' Returning the result is the loop's normal exit.
                    dbs.AutomaticCacheUpdate = False
                    Return dbs.Execute()
                End Using
            Catch bex As BW2Exception
                ' After HandleIOProblem the While loop builds a fresh script and retries the whole
                ' batch.
                HandleIOProblem()
            End Try
        End While
    End Function

#End Region

End Class
