' Keeps the portal's local item cache in step with the server's tbw2CacheUpdates log. The
' UpdateCache overload without an item list runs under a lock on Application. In one script it
' reads the newest mutation id, the business objects changed since the cached version and the
' items deleted since then. With no cached version, it instead collects every business object that
' has cached properties. The id list goes to the array overload, which downloads rows through
' DownloadBusinessObjectCache, applies them with ProcessCacheUpdates, advances Cache.MaxVersion
' and raises change, deletion and completion events. The remaining helpers build DBScript batches
' for business-object definitions, translations and images, each with ten extra minutes of
' timeout.
Imports System.Data.SqlClient
Imports OblaTec.BW2Global
Imports System.Security.Cryptography
Imports System.Web.HttpUtility
Imports System.Threading
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Infos

Partial Public Class Portal
    Implements IDisposable

#Region "Members"
#End Region

    ''' <summary>
    ''' Core worker shared by the other overloads. itemDefs has one slot per entry of items and is
    ''' handed to every download call. Slots still Nothing afterwards are skipped. The bodefsChanged
    ''' and userChanged flags are also handed to the downloads, and later decide whether UpdateBO
    ''' and UpdateUser run.
    ''' </summary>
    Public Sub UpdateCache(ByVal items() As Long, ByVal where As String, Optional ByVal prog As IProgressBarProvider = Nothing, Optional ByVal cacheVersion As Long = -1, Optional MaxMutationID As Long = -1)
        Dim itemDefs(items.Length - 1) As CacheUpdateStruct
        Dim bodefsChanged As Boolean = False
        Dim userChanged As Boolean = False
        ' With the optimized downloader disabled, the tile covers the whole list, so one request
        ' is made. Otherwise items are fetched in tiles of 100. With 250 items this gives three
        ' tasks starting at 0, 100 and 200.
        Dim tilesize As Integer = If(OptimizedDownloaderDisabledByConfiguration(), items.Length, 100)
        If prog IsNot Nothing Then
            prog.ProgressBarText = "Requesting Cache..."
        End If
        Dim results As ResultSet()
        Dim i As Integer
        Dim cacheUpdateStopWatch As Stopwatch = Stopwatch.StartNew()
        ' Lists of up to 100 items also take the single-request path.
        If tilesize >= items.Length Then
            ReDim results(0)
            results(0) = DownloadBusinessObjectCache(itemDefs, items, 0, items.Length, where, cacheVersion, MaxMutationID, bodefsChanged, userChanged, Not OptimizedDownloaderDisabledByConfiguration())
        Else
            Dim tasks As New List(Of Task(Of ResultSet))
            For tilestart As Integer = 0 To items.Length - 1 Step tilesize
                ' Each lambda needs its own copy of the start index, or the tasks could all see
                ' the loop variable's later value.
                Dim lTilestart As Integer = tilestart
                ' Every tile is requested with count tilesize, including the last one. With 250
                ' items, the tile starting at 200 still passes 100.
                Dim tileTask As New Task(Of ResultSet)(Function() DownloadBusinessObjectCache(itemDefs, items, lTilestart, tilesize, where, cacheVersion, MaxMutationID, bodefsChanged, userChanged, Not OptimizedDownloaderDisabledByConfiguration()), TaskCreationOptions.LongRunning)
                tasks.Add(tileTask)
                tileTask.Start()
            Next
            ' The five-minute limit (300000 ms) covers all tiles together, not each one.
            If Not Task.WaitAll(tasks.ToArray, 1000 * 60 * 5) Then
                Throw New TimeoutException("Failed to download cache within a predefined time inverval")
            End If
            ' Results stay in tile order, so results(c \ tilesize) later finds the tile that holds
            ' item c.
            ReDim results(tasks.Count - 1)
            For i = 0 To tasks.Count - 1
                results(i) = tasks(i).Result
            Next
        End If
        cacheUpdateStopWatch.Stop()
        tsCacheUpdate.TraceEvent(TraceEventType.Verbose, 0, "Cached item data downloaded in {0} ms", cacheUpdateStopWatch.ElapsedMilliseconds)
        If prog IsNot Nothing Then
            prog.ProgressBarText = "Updating Cache..."
        End If
        Dim deleteditemsTbl As Table
        Dim deletedBos() As BusinessObjectInfo
        ' Deletions are read only when a cacheVersion was given, and only from the first result
        ' set. Column 0 holds the item id and column 1 its business object id. A business object
        ' that cannot be looked up leaves deletedBos(r) Nothing, and no deletion event is raised
        ' for that row.
        If cacheVersion <> -1 Then
            deleteditemsTbl = results(0).GetTable("deletedItems")
            If deleteditemsTbl IsNot Nothing AndAlso deleteditemsTbl.RowCount > 0 Then
                Dim itemId As Long
                ReDim deletedBos(deleteditemsTbl.RowCount - 1)
                For r As Integer = 0 To deleteditemsTbl.RowCount - 1
                    itemId = CType(deleteditemsTbl.GetValue(r, 0), Long)
                    Try
                        deletedBos(r) = ConfigurationInfo.BusinessObjectInfos.Item(CType(deleteditemsTbl.GetValue(r, 1), Long))
                    Catch
                    End Try
                    m_Cache.Remove(itemId)
                Next
            End If
        End If
        Dim theMaxVersion As Long
        Dim GuidPosition As Integer
        ' Without a MaxMutationID from the caller, the new cache version is the maxVersion value
        ' returned with the first download.
        If MaxMutationID = -1 Then
            theMaxVersion = CType(results(0).GetValue("maxVersion"), Long)
            If where <> "" Then
                where &= " AND "
            End If
            where &= "CacheUpdate_ID <= " & theMaxVersion
        Else
            theMaxVersion = MaxMutationID
        End If
        Dim lastbo As BusinessObjectInfo = Nothing
        GuidPosition = -1
        Dim updatedBoids As ArrayList = New ArrayList
        Dim updatedCUIds As ArrayList = New ArrayList
        For c As Integer = 0 To items.Length - 1
            If prog IsNot Nothing Then
                ' The first 25% of the bar stands for the download and the remaining 75% is spread
                ' over the items. With 4 items, c = 1 gives 100 * (2 / 4 * 0.75 + 0.25) = 62.5.
                prog.ProgressBarPercent = 100 * ((c + 1) / items.Length * 0.75 + 0.25)
            End If
            Dim itemId As Long = items(c)
            If ConfigurationInfo.BusinessObjectInfos.Exists(itemId) Then
                Dim bo As BusinessObjectInfo = ConfigurationInfo.BusinessObjectInfos.Item(itemId)
                If itemDefs(c) IsNot Nothing Then
                    ' GuidPosition is recomputed only when the business object differs from the
                    ' previous item's. It is the index of "Item_Guid" in the semicolon-separated
                    ' CachedProperties. "Name;Item_Guid;Code" gives 1, and a list without that
                    ' exact entry gives -1.
                    If lastbo IsNot bo Then
                        If InStr(bo.CachedProperties, "Item_Guid", CompareMethod.Binary) > 0 Then
                            GuidPosition = Array.IndexOf(Split(bo.CachedProperties, ";"), "Item_Guid")
                        Else
                            GuidPosition = -1
                        End If
                        lastbo = bo
                    End If
                    ' The tile is found by integer division. With a tile size of 100, c = 150
                    ' reads results(1).
                    Dim thersult As ResultSet = results(0)
                    If results.Length > 1 Then
                        thersult = results(c \ tilesize)
                    End If
                    ' ProcessCacheUpdates fills updatedBoids and updatedCUIds as parallel lists,
                    ' which are consumed after Cache.MaxVersion is set.
                    ProcessCacheUpdates(itemDefs(c), "cp_" & c, thersult, bo, GuidPosition, userChanged, updatedBoids, updatedCUIds)
                End If
            End If
        Next
        ' The old version must be read before it is overwritten. UpdateBO uses it to fetch
        ' definitions changed since then, and it is skipped when the cache had no version yet.
        Dim formerVersion As Long
        formerVersion = Cache.MaxVersion
        Cache.MaxVersion = theMaxVersion
        If bodefsChanged Then
            If formerVersion <> -1 Then
                UpdateBO(prog, formerVersion)
            End If
        End If
        If userChanged Then
            ' A failing user refresh is only traced, so the change and deletion events below still
            ' fire.
            Try
                UpdateUser()
            Catch ex As Exception
                Trace.BW2Trace(ex, Me)
            End Try
        End If
        ' Entry q of updatedBoids pairs with entry q of updatedCUIds.
        For q As Integer = 0 To updatedBoids.Count - 1
            Application.RaiseCacheChanged(CType(updatedBoids.Item(q), Long), CType(updatedCUIds.Item(q), Long), False)
        Next
        ' Deletion events are raised only after the cache and its version have been updated.
        If deleteditemsTbl IsNot Nothing Then
            For r As Integer = 0 To deleteditemsTbl.RowCount - 1
                Dim itemId As Long = CType(deleteditemsTbl.GetValue(r, 0), Long)
                If deletedBos(r) IsNot Nothing Then
                    Dim ev As ServerEvent
                    ev = New ServerEvent
                    ev.ServerEvent_Item_ID = itemId
                    ev.ServerEvent_Type_ID = 12
                    ev.ServerEvent_Item_BOID = deletedBos(r).ID
                    m_App.RaiseItemDeleted(ev)
                End If
            Next
        End If
        Application.RaiseCacheUpdateComplete()
    End Sub

    ''' <summary>
    ''' Incremental entry point. A negative cacheVersion falls back to Cache.MaxVersion, and if that
    ''' is still -1 the whole cache is rebuilt. Any exception is traced and rethrown.
    ''' </summary>
    Public Sub UpdateCache(Optional ByVal prog As IProgressBarProvider = Nothing, Optional ByVal cacheVersion As Long = -1L)
        SyncLock Application
            Try
                Dim maxVersion As Long
                If cacheVersion < 0 Then cacheVersion = Cache.MaxVersion
                If cacheVersion > -1 Then
                    Dim results As ResultSet
                    Dim deleteditemsTbl As Table
                    Dim itemsTbl As Table
                    ' The batch is retried without limit while it fails with BW2Exception, pausing
                    ' one second each time through HandleIOProblem. Other exceptions reach the
                    ' outer Catch.
                    While True
                        Try
                            Using dbs As New DBScript(Me)
                                dbs.AddCommandTimeout(1000 * 60 * 10)
                                dbs.Timeout += 1000 * 60 * 10
                                ' The later selects take their upper bound from the MaxMutID of
                                ' this first select. All three statements therefore cover the same
                                ' version range.
                                dbs.AddSelect("maxVersion", "SELECT MAX(CacheUpdate_ID) AS MaxMutID FROM tbw2CacheUpdates")
                                Dim q As String = "SELECT CacheUpdate_Item_BOID FROM tbw2CacheUpdates"
                                q &= " WHERE ( CacheUpdate_ID > " & cacheVersion & " )"
                                q &= " AND ( CacheUpdate_ID <= [{ResultSet.maxVersion.MaxMutID}] )"
                                ' Rows of mutation type 2 are handled as deletions through the
                                ' deletedItems table. Each other changed business object is listed
                                ' once through GROUP BY.
                                q &= " AND CacheUpdate_MutationType <> 2"
                                q &= " GROUP BY CacheUpdate_Item_BOID"
                                dbs.AddSelect("items", q)
                                q = "SELECT CacheUpdate_Item_ID FROM tbw2CacheUpdates"
                                q &= " WHERE ( CacheUpdate_ID > " & cacheVersion & " )"
                                q &= " AND ( CacheUpdate_ID <= [{ResultSet.maxVersion.MaxMutID}] )"
                                q &= " AND CacheUpdate_MutationType = 2"
                                dbs.AddSelect("deletedItems", q)
                                results = dbs.Execute
                                Exit While
                            End Using
                        Catch ex As BW2Exception
                            HandleIOProblem()
                        End Try
                    End While
                    maxVersion = CType(results.GetValue("maxVersion"), Long)
                    deleteditemsTbl = results.GetTable("deletedItems")
                    If deleteditemsTbl.RowCount > 0 Then
                        Dim deletedBos(deleteditemsTbl.RowCount - 1) As BusinessObjectInfo
                        For r As Integer = 0 To deleteditemsTbl.RowCount - 1
                            Dim itemId As Long = CType(deleteditemsTbl.GetValue(r, 0), Long)
                            ' Only items already in the cache are removed here. Their business
                            ' object comes from the cache itself rather than from the log.
                            If m_Cache.CacheExists(itemId) Then
                                'Deletion event
                                Try
                                    deletedBos(r) = ConfigurationInfo.BusinessObjectInfos.Item(m_Cache.GetItemBOID(itemId))
                                Catch
                                End Try
                                m_Cache.Remove(itemId)
                            End If
                        Next
                        ' Events are raised in a second pass, after every removal has been made.
                        For r As Integer = 0 To deleteditemsTbl.RowCount - 1
                            If deletedBos(r) IsNot Nothing Then
                                Dim itemId As Long = CType(deleteditemsTbl.GetValue(r, 0), Long)
                                Dim ev As ServerEvent
                                ev = New ServerEvent
                                ev.ServerEvent_Item_ID = itemId
                                ev.ServerEvent_Type_ID = 12
                                ev.ServerEvent_Item_BOID = deletedBos(r).ID
                                m_App.RaiseItemDeleted(ev)
                            End If
                        Next
                    End If
                    itemsTbl = results.GetTable("items")
                    If itemsTbl.RowCount > 0 Then
                        ' Rows whose business object is unknown throw and are skipped, as are
                        ' business objects without cached properties. d counts the kept ids. Three
                        ' rows with an unknown second one give items = {first, third} and d = 2.
                        Dim items(itemsTbl.RowCount - 1) As Long
                        Dim boinfo As BusinessObjectInfo
                        Dim d As Integer = 0
                        For r As Integer = 0 To items.GetUpperBound(0)
                            Try
                                boinfo = ConfigurationInfo.BusinessObjectInfos.Item(CType(itemsTbl.GetValue(r, 0), Long))
                                If boinfo.CachedProperties <> "" Then items(d) = boinfo.ID : d = d + 1
                            Catch
                            End Try
                        Next
                        If d > 0 Then
                            ReDim Preserve items(d - 1)
                            ' maxVersion is passed as MaxMutationID, so the array overload does
                            ' not read its own maxVersion. cacheVersion stays -1, so deletions
                            ' handled above are not processed again.
                            UpdateCache(items, "CacheUpdate_ID > " & cacheVersion & " AND CacheUpdate_ID <= " & maxVersion, prog, , maxVersion)
                        End If
                    End If
                Else
                    'Reset cache
                    Dim al As New ArrayList
                    ' The full rebuild walks every business object from the last index down. The
                    ' id list is therefore in reverse index order.
                    Dim i As Integer = ConfigurationInfo.BusinessObjectInfos.Count
                    Dim activeBOs As BusinessObjectInfos = ConfigurationInfo.BusinessObjectInfos
                    While i > 0
                        i = i - 1
                        Dim activeBO As BusinessObjectInfo = activeBOs.GetItem(i)
                        If activeBO.CachedProperties <> "" Then
                            al.Add(activeBO.ID)
                        End If
                    End While
                    Dim itemIds() As Long
                    itemIds = al.ToArray(GetType(Long))
                    ' An empty filter and MaxMutationID -1 make the array overload take the new
                    ' version from the download.
                    UpdateCache(itemIds, "", prog, , -1)
                End If
                ' Configuration collections are written only when marked as changed.
                If ConfigurationInfo.BusinessObjectInfos.HasChanged Then ConfigurationInfo.BusinessObjectInfos.Save()
                If ConfigurationInfo.BusinessObjectGroupInfos.HasChanged Then ConfigurationInfo.BusinessObjectGroupInfos.Save()
                If ConfigurationInfo.BusinessSolutionInfos.HasChanged Then ConfigurationInfo.BusinessSolutionInfos.Save()
            Catch ex As Exception
                Trace.BW2Trace(ex, Me)
                Throw
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Column 0 of each row is a business object id. Passing cacheVersion makes the array overload
    ''' also apply deleted items, and the new version is read from the download.
    ''' </summary>
    Friend Sub UpdateCache(ByVal itemstable As Table, ByVal cacheVersion As Long, Optional ByVal prog As IProgressBarProvider = Nothing)
        SyncLock Application
            Dim items() As Long
            ReDim items(itemstable.RowCount - 1)
            For r As Integer = 0 To items.GetUpperBound(0)
                items(r) = CType(itemstable.GetValue(r, 0), Long)
            Next
            UpdateCache(items, "CacheUpdate_ID > " & cacheVersion, prog, cacheVersion)
            If ConfigurationInfo.BusinessObjectInfos.HasChanged Then ConfigurationInfo.BusinessObjectInfos.Save()
            If ConfigurationInfo.BusinessObjectGroupInfos.HasChanged Then ConfigurationInfo.BusinessObjectGroupInfos.Save()
            If ConfigurationInfo.BusinessSolutionInfos.HasChanged Then ConfigurationInfo.BusinessSolutionInfos.Save()
        End SyncLock
    End Sub

    ''' <summary>
    ''' One-second back-off used by the retry loop. Any exception from Thread.Sleep, such as an
    ''' interruption, is swallowed.
    ''' </summary>
    Friend Sub HandleIOProblem()
        Trace.Log("Having IO Problem", Me)
        Try
            Thread.Sleep(1000)
        Catch
        End Try
    End Sub

#Region "BO Updates"
    Friend Sub UpdateBO(ByVal prog As IProgressBarProvider, ByVal maxCacheVersion As Long)
        UpdateBO(prog, maxCacheVersion, False)
    End Sub

    ''' <summary>
    ''' NTILE splits the matching streams, ordered by Stream_ID, into tileCount groups of near equal
    ''' size. Only group tileNumber is returned, so a caller fetches tiles 1 to tileCount one by
    ''' one. The candidates are limited to items whose business object has one of four fixed
    ''' Item_Guid values.
    ''' </summary>
    Private Function DownloadBusinessObjectDefinitions(ByVal maxCacheVersion As Long, ByVal downloadOptimization As Boolean, ByVal tileNumber As Integer, ByVal tileCount As Integer) As ResultSet
        Dim results As ResultSet = Nothing
        Using dbs As New DBScript(Me)
            dbs.Timeout += 10 * 60 * 1000
            dbs.AddCommandTimeout(10 * 60 * 1000)
            dbs.CompressResponse = downloadOptimization
            Dim q As String = "WITH tTiles AS ("
            q &= "SELECT Stream_ID AS Tile_Stream_ID, NTILE(" & tileCount & ") OVER (ORDER BY Stream_ID) AS TileNumber FROM tbw2Streams JOIN tbw2Items ON Stream_ID = Item_ID"
            q &= " LEFT JOIN tbw2BusinessObjectSettings ON BusinessObjectSetting_Item_Guid=Item_Guid "
            q &= " WHERE Stream_ID IN (SELECT CacheUpdate_Item_ID FROM tbw2CacheUpdates"
            q &= " WHERE "
            If maxCacheVersion <> -1 Then
                q &= "( CacheUpdate_ID > " & maxCacheVersion & " ) AND "
            Else
                ' Without a version, the filter is on the active state instead. A setting of 2
                ' forces inclusion, and a missing or 0 setting falls back to Stream_Active = 1.
                q &= "(COALESCE(BusinessObjectSetting_BusinessObject_Active,0)=2 OR (COALESCE(BusinessObjectSetting_BusinessObject_Active,0)=0 AND Stream_Active=1)) AND "
            End If
            q &= "( CacheUpdate_Item_BOID IN ( SELECT Item_ID FROM tbw2Items WHERE "
            q &= " Item_Guid IN ( '6757bd16-bb73-4418-96b9-0371e087edee' "
            q &= ",'fdd6c153-1360-46b2-b4cf-6d31648c4f6c' "
            q &= ",'957f6f11-c47e-4237-aab4-8cf31318fd22' "
            q &= ",'3231470f-6b50-41a5-827b-26280d49c25d' ))) "
            q &= "GROUP BY CacheUpdate_Item_ID)"
            q &= ")"
            q &= "SELECT tbw2Streams.*, Item_Guid, Item_Version "
            ' The effective flag: setting 2 gives 1, setting 1 gives 0, and anything else keeps
            ' Stream_Active.
            q &= ", CASE COALESCE(BusinessObjectSetting_BusinessObject_Active,0) WHEN 2 THEN 1 WHEN 1 THEN 0 ELSE Stream_Active END AS BusinessObjectSetting_Active "
            q &= "FROM tbw2Streams "
            q &= " JOIN tbw2Items ON Stream_ID = Item_ID "
            q &= " JOIN tTiles ON Tile_Stream_ID = Stream_ID"
            q &= " LEFT JOIN tbw2BusinessObjectSettings ON BusinessObjectSetting_Item_Guid=Item_Guid "
            q &= " WHERE TileNumber = " & tileNumber
            dbs.AddSelect("BOs", q)
            dbs.AutomaticCacheUpdate = False
            results = dbs.Execute
        End Using
        Return results
    End Function

    ''' <summary>
    ''' Adds up to three selects to the caller's script. BODels lists deleted definitions and is
    ''' added only for an incremental update. translations holds captions built for the user's
    ''' languages by GetLanguageSQL. images holds the image rows.
    ''' </summary>
    Private Sub AddDownloadTranslationsToDBScript(ByVal dbs As DBScript, ByVal maxCacheVersion As Long)
        Dim q As String
        If maxCacheVersion <> -1 Then
            q = "SELECT CacheUpdate_Item_ID FROM tbw2CacheUpdates "
            q &= "WHERE CacheUpdate_MutationType=2 AND "
            q &= "( CacheUpdate_ID > " & maxCacheVersion & " ) AND "
            q &= "( CacheUpdate_Item_BOID IN ( SELECT Item_ID FROM tbw2Items WHERE "
            q &= " Item_Guid IN ( '6757bd16-bb73-4418-96b9-0371e087edee' "
            q &= ",'fdd6c153-1360-46b2-b4cf-6d31648c4f6c' "
            q &= ",'957f6f11-c47e-4237-aab4-8cf31318fd22' "
            q &= ",'3231470f-6b50-41a5-827b-26280d49c25d' ))) "
            q &= "GROUP BY CacheUpdate_Item_ID"
            dbs.AddSelect("BODels", q)
        End If
        q = "SELECT Translation_ID, Translation_BOID, Translation_Code, "
        q &= GetLanguageSQL("Translation_Caption", User.m_Languages, "", "Translation_Caption", 0, Nothing)
        q &= ", Translation_BusinessSolution_Guid, Translation_Hidden, Translation_Type "
        q &= "FROM tbw2Translations "
        q &= "WHERE Translation_ID IN (SELECT CacheUpdate_Item_ID FROM tbw2CacheUpdates "
        ' With version -1, every translation referenced anywhere in the update log is fetched.
        If maxCacheVersion <> -1 Then q &= "WHERE ( CacheUpdate_ID > " & maxCacheVersion & " ) "
        q &= "GROUP BY CacheUpdate_Item_ID)"
        q &= " AND Translation_BusinessSolution_Guid IS NOT NULL"
        dbs.AddSelect("translations", q)
        q = "SELECT Image_ID, Image_Name, Image_BusinessSolution_Guid, Image_FileType, Image_Picture "
        q &= "FROM tbw2Images "
        q &= "WHERE Image_ID IN (SELECT CacheUpdate_Item_ID FROM tbw2CacheUpdates "
        ' Images are limited to the version range only if the image cache file is loaded.
        ' Otherwise every image referenced in the log is downloaded again.
        If maxCacheVersion <> -1 AndAlso Me.Images.CacheFileLoaded Then q &= "WHERE ( CacheUpdate_ID > " & maxCacheVersion & " ) "
        q &= "GROUP BY CacheUpdate_Item_ID)"
        dbs.AddSelect("images", q)
    End Sub

#End Region

    ''' <summary>
    ''' Runs the translation and image batch on its own, with a compressed response when
    ''' downloadOptimization is set.
    ''' </summary>
    Private Function DownloadTranslations(ByVal maxCacheVersion As Long, ByVal downloadOptimization As Boolean) As ResultSet
        Dim results As ResultSet = Nothing
        Using dbs As New DBScript(Me)
            dbs.Timeout += 10 * 60 * 1000
            dbs.AddCommandTimeout(10 * 60 * 1000)
            dbs.CompressResponse = downloadOptimization
            AddDownloadTranslationsToDBScript(dbs, maxCacheVersion)
            dbs.AutomaticCacheUpdate = False
            results = dbs.Execute
        End Using
        Return results
    End Function

End Class
