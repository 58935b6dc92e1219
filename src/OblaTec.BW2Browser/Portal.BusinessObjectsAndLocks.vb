' Refreshes business object definitions, translations and images from the database into the
' configuration collections and caches, and keeps item lock state in step with application events.
' UpdateBO downloads either through parallel tasks (one translation task plus three partitioned
' definition tasks) or through one script retried on BW2Exception. It then removes deleted items,
' decodes each row's six streams and routes them by business ID to the matching collection. After
' saving, it loads images and translations from the first result set and rebuilds cache entries.
' The lock and update handlers act only when this instance is Application.Portal;
' GetRegistryEntryValue memoizes resolved values in m_htRegCache.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Database
Imports System.IO
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.BusinessObjects
Imports Nortavex.Shared
Imports System.Data.Common
Imports OblaTec.BW2Browser.Services.Notification

Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Infos.BusinessObjectInfo
Namespace Global.OblaTec.BW2Browser
Partial Public Class Portal
#Region " Private/Internal members"
  'database cache
  ' These fields are declared in Portal.vb, with their initial values; this repeat of them is
  ' left out of the build.
#If PORTAL_MEMBERS_REPEATED Then
  Friend m_Cache As Cache
  Friend m_TranslationCache As TranslationCache
  Friend m_ImageCache As ImageCache
  ''' <summary>
  ''' Maps a locked item ID to the ID of its business object; entries are added by ItemLocked and
  ''' removed by ItemUnlocked, and IsLocked reads the keys.
  ''' </summary>
  Private m_lockedItems As Hashtable
  Private m_UpdateLockState As Boolean
  Friend m_htRegCache As Hashtable
  Private Shared ReadOnly tsCacheUpdate As TraceSource
#End If

#End Region

#Region " Update"
  ''' <summary>
  ''' A maxCacheVersion of -1 means a full reload of active items; any other value fetches only
  ''' items with CacheUpdate_ID greater than it and also applies deletions.
  ''' </summary>
  Private Sub UpdateBO(ByVal prog As IProgressBarProvider, ByVal maxCacheVersion As Long, ByVal downloadOptimization As Boolean)
    If prog IsNot Nothing Then prog.ProgressBarText = "Requesting Business Objects..."

    ' A full reload rebuilds every collection from scratch, so stale entries from an earlier
    ' update are dropped first rather than merged with the new rows.
    If maxCacheVersion = -1 Then ' ok, clear hashtable if collection held memory from previous updates
      ConfigurationInfo.BusinessObjectInfos.Clear()
      ConfigurationInfo.BusinessObjectGroupInfos.Clear()
      ConfigurationInfo.BusinessObjectInfos.m_GroupMembers.Clear()
      ConfigurationInfo.BusinessSolutionInfos.Clear()
      PatternInfos.Clear()
      Images.Clear()
      Translation.Clear()
    End If

    Dim sw = Stopwatch.StartNew()
    Dim rs() As ResultSet
    If downloadOptimization Then
      Dim tasks = New List(Of Task(Of ResultSet))
      ' This task's result becomes rs(0), which is where the deletion, image and translation
      ' tables are read later; the three partition results become rs(1) to rs(3).
      Dim t0 = New Task(Of ResultSet)(Function() DownloadTranslations(maxCacheVersion, downloadOptimization), TaskCreationOptions.LongRunning)
      tasks.Add(t0)
      t0.Start()

      Dim Partitions As Integer = 3
      For partition As Integer = 1 To Partitions
        ' Each lambda needs its own copy of the partition number; capturing the loop variable
        ' directly would share one variable across all three tasks.
        Dim part = partition
        Dim t1 = New Task(Of ResultSet)(Function() DownloadBusinessObjectDefinitions(maxCacheVersion, downloadOptimization, part, Partitions), TaskCreationOptions.LongRunning)
        tasks.Add(t1)
        t1.Start()
      Next
      ' Waits up to 300000 ms (five minutes) for all four tasks; a faulted task makes WaitAll
      ' throw instead of returning False.
      If Task.WaitAll(tasks.ToArray, 300000) = False Then Throw New TimeoutException("Failed to download business object definitions within a predefined time inverval")
      ReDim rs(tasks.Count - 1)
      For i = 0 To tasks.Count - 1
        rs(i) = tasks(i).Result
      Next
    Else
      ReDim rs(0)
      ' Only EvriNia is retried, after HandleIOProblem, with no retry limit. Any other exception
      ' propagates.
      Do
        Try
          Using db As New DBScript(Me)
            ' Both the script timeout and the command timeout are extended by 600000 ms because
            ' the full definition download can be large.
            db.Timeout += 10 * 60 * 1000 'add 10 minutes timeout
            db.AddCommandTimeout(10 * 60 * 1000) 'add 10 minutes timeout
            db.CompressResponse = downloadOptimization

            Dim sql As String

            sql = "SELECT tbw2Streams.*, Item_Guid, Item_Version "
            ' Folds the per-item setting into one flag: setting 2 forces active (1), setting 1
            ' forces inactive (0), and 0 or no setting row falls back to Stream_Active.
            sql &= ", CASE COALESCE(BusinessObjectSetting_BusinessObject_Active,0) WHEN 2 THEN 1 WHEN 1 THEN 0 ELSE Stream_Active END AS BusinessObjectSetting_Active"
            sql &= " FROM tbw2Streams INNER JOIN"
            sql &= " tbw2Items ON Stream_ID = Item_ID"
            sql &= " LEFT JOIN tbw2BusinessObjectSettings ON BusinessObjectSetting_Item_Guid=Item_Guid"
            sql &= " WHERE Stream_ID IN (SELECT CacheUpdate_Item_ID FROM tbw2CacheUpdates"
            sql &= " WHERE "
            ' An incremental update takes every changed item whatever its active state, so
            ' deactivations also reach the client; a full reload selects only items the CASE above
            ' treats as active.
            If maxCacheVersion <> -1 Then
              sql &= "( CacheUpdate_ID > " & maxCacheVersion & " ) AND "
            Else
              sql &= "(COALESCE(BusinessObjectSetting_BusinessObject_Active,0)=2 OR (COALESCE(BusinessObjectSetting_BusinessObject_Active,0)=0 AND Stream_Active=1)) AND "
            End If
            ' Limits the rows to items whose business object is one of the four kinds the Select
            ' Case below dispatches on.
            sql &= "( CacheUpdate_Item_BOID IN ( SELECT Item_ID FROM tbw2Items WHERE "
            sql &= " Item_Guid IN ( '6757bd16-bb73-4418-96b9-0371e087edee' "
            sql &= ",'fdd6c153-1360-46b2-b4cf-6d31648c4f6c' "
            sql &= ",'957f6f11-c47e-4237-aab4-8cf31318fd22' "
            sql &= ",'3231470f-6b50-41a5-827b-26280d49c25d' ))) "
            ' Grouping by item ID collapses several cache-update records for the same item into
            ' one row.
            sql &= "GROUP BY CacheUpdate_Item_ID)"
            db.AddSelect("BOs", sql)

            ' In this path the translations and images share the script, so rs(0) carries both the
            ' BOs table and those tables.
            AddDownloadTranslationsToDBScript(db, maxCacheVersion)
            rs(0) = db.Execute
          End Using
          Exit Do
        Catch Ex As BW2Exception
          HandleIOProblem()
        End Try
      Loop
    End If
    sw.Stop()

    tsCacheUpdate.TraceEvent(TraceEventType.Verbose, 0, "Business object definitions downloaded in {0} ms", sw.ElapsedMilliseconds)
    If prog IsNot Nothing Then prog.ProgressBarText = "Updating Business Objects..."
    Dim t As Tools.Table
    ' Deleted items are processed only on incremental updates; the BODels table may be absent,
    ' hence the Nothing check.
    If maxCacheVersion <> -1 Then
      'get deleted items
      t = rs(0).GetTable("BODels")
      If t IsNot Nothing Then
        For i As Integer = 0 To t.RowCount - 1
          Dim ItemID As Long
          ItemID = CLng(t.GetValue(i, 0))
          ' The ID leaves the Cache and then at most one collection, checked in this fixed order.
          Cache.Remove(ItemID)
          If ConfigurationInfo.BusinessObjectInfos.Exists(ItemID) Then
            ConfigurationInfo.BusinessObjectInfos.Remove(ConfigurationInfo.BusinessObjectInfos(ItemID))
          ElseIf ConfigurationInfo.BusinessObjectGroupInfos.Exists(ItemID) Then
            ConfigurationInfo.BusinessObjectGroupInfos.Remove(ConfigurationInfo.BusinessObjectGroupInfos(ItemID))
          ElseIf ConfigurationInfo.BusinessSolutionInfos.Exists(ItemID) Then
            ConfigurationInfo.BusinessSolutionInfos.Remove(ConfigurationInfo.BusinessSolutionInfos(ItemID))
          ElseIf PatternInfos.Exists(ItemID) Then
            PatternInfos.Remove(PatternInfos(ItemID))
          End If
        Next
      End If
    End If

    Dim nBO As Integer = 0
    Dim nBS As Integer = 0
    Dim nGroups As Integer = 0
    Dim nPatterns As Integer = 0

    ' With several result sets, index 0 is the translation download and has no BOs table to walk,
    ' so the loop starts at 1; with a single result set it starts at 0.
    For rsIndex As Integer = If(rs.Length > 1, 1, 0) To rs.Length - 1
      t = rs(rsIndex).GetTable("BOs")
      Dim RowCount As Integer = t.RowCount
      If RowCount > 0 Then
        Dim bo_ID = t.Columns.Column("Stream_BOID").Index
        Dim itemid = t.Columns.Column("Stream_ID").Index
        Dim item_Guid = t.Columns.Column("Item_Guid").Index
        Dim item_version = t.Columns.Column("Item_Version").Index
        ' Six slots, holding the column indices of Stream_Stream0 to Stream_Stream5.
        Dim streams(5) As Integer

        For i = 0 To 5
          streams(i) = t.Columns.Column("Stream_Stream" & Format(i, "0")).Index
        Next

        For nBOCur = 0 To RowCount - 1

          ' Progress is reported every tenth row; with four result sets, rsIndex 2, row 49 of 100
          ' gives 100/3*(1+0.5) = 50 percent.
          If nBOCur Mod 10 = 0 Then
            If prog IsNot Nothing Then
              If rs.Length > 1 Then
                prog.ProgressBarPercent = Math.Min(100.0 / (rs.Length - 1) * (rsIndex - 1 + (nBOCur + 1) / RowCount), 100)
              Else
                prog.ProgressBarPercent = Math.Min(100.0 * ((nBOCur + 1) / RowCount), 100)
              End If
            End If
          End If

          Dim bo_boid As Long = CLng(t.GetValue(nBOCur, bo_ID))
          Dim bo_guid As String = CStr(t.GetValue(nBOCur, item_Guid))
          Dim bo_itemid As Long = CLng(t.GetValue(nBOCur, itemid))
          Dim bo_version As Long = CLng(t.GetValue(nBOCur, item_version))

          'hanlde old dbase version 1,2 
          Dim bo_Active As Boolean = True
          ' Stream_Active is read first and BusinessObjectSetting_Active overrides it when
          ' present; a failed conversion keeps the previous value, so the default stays True.
          If t.Columns("Stream_Active") Then
            Try
              bo_Active = CBool(t.GetValue(nBOCur, "Stream_Active"))
            Catch ex As Exception
              'keep active
            End Try
          End If

          If t.Columns("BusinessObjectSetting_Active") Then
            Try
              bo_Active = CBool(t.GetValue(nBOCur, "BusinessObjectSetting_Active"))
            Catch ex As Exception
              'keep active
            End Try
          End If


          ' Packs the six streams as a 4-byte length from BitConverter followed by the bytes, with
          ' a null stream written as length 0. The BinaryReader handed to Update reads them back
          ' in the same order.
          Dim ms As New MemoryStream
          Dim length As Byte()
          For i = 0 To 5
            Dim prop As Byte() = CType(t.GetValue(nBOCur, streams(i)), Byte())
            If Not prop Is Nothing Then
              length = BitConverter.GetBytes(prop.Length)
              ms.Write(length, 0, length.Length)
              ms.Write(prop, 0, prop.Length)
            Else
              ms.WriteByte(0)
              ms.WriteByte(0)
              ms.WriteByte(0)
              ms.WriteByte(0)
            End If
          Next i
          ' Rewinds so the reader starts at the first length prefix.
          ms.Seek(0, SeekOrigin.Begin)
          Dim bw As New BinaryReader(ms)

          ' Rows whose business ID matches none of the four cases are skipped; solutions and
          ' patterns are always passed as active regardless of the flags read above.
          Select Case bo_boid
            Case ConfigurationInfo.m_BusinessIDs("6757bd16-bb73-4418-96b9-0371e087edee") 'BO
              ConfigurationInfo.BusinessObjectInfos.Update(bo_itemid, bo_guid, bo_version, bw, bo_Active)
              nBO += 1
            Case ConfigurationInfo.m_BusinessIDs("fdd6c153-1360-46b2-b4cf-6d31648c4f6c") 'BS
              ConfigurationInfo.BusinessSolutionInfos.Update(bo_itemid, bo_guid, bo_version, bw, True)
              nBS += 1
            Case ConfigurationInfo.m_BusinessIDs("957f6f11-c47e-4237-aab4-8cf31318fd22") 'group
              ConfigurationInfo.BusinessObjectGroupInfos.Update(bo_itemid, bo_guid, bo_version, bw, bo_Active)
              nGroups += 1
            Case ConfigurationInfo.m_BusinessIDs("3231470f-6b50-41a5-827b-26280d49c25d")
              PatternInfos.Update(bo_itemid, bo_guid, bo_version, bw, True)
              nPatterns += 1
          End Select

        Next
      End If
    Next
    ' Only collections that actually received rows are saved.
    If nBO > 0 Then ConfigurationInfo.BusinessObjectInfos.Save()
    If nBS > 0 Then ConfigurationInfo.BusinessSolutionInfos.Save()
    If nGroups > 0 Then ConfigurationInfo.BusinessObjectGroupInfos.Save()
    If nPatterns > 0 Then PatternInfos.Save()

    ' In both download paths the image and translation tables live in rs(0).
    Dim count As Integer = rs(0).GetRowCount("images")
    If count > 0 Then 'update m_ImageCache
      If prog IsNot Nothing Then prog.ProgressBarText = "Updating Images..."
      t = rs(0).GetTable("images")
      m_ImageCache.LoadFromTable(t, prog)
    End If

    count = rs(0).GetRowCount("translations")
    If count > 0 Then 'update translation Cache
      If prog IsNot Nothing Then prog.ProgressBarText = "Updating Translations..."
      t = rs(0).GetTable("translations")
      Dim l As Long
      ' Translations are kept only for the two business objects tested below; rows of the first
      ' one are marked as RTF.
      Dim isRTFBOID = ConfigurationInfo.BusinessObjectInfos("8c3adf7f-389e-4833-8da8-2821735f367e").ID

      For i As Integer = 0 To count - 1
        If prog IsNot Nothing Then prog.ProgressBarPercent = 100.0 * ((i + 1) / count)

        l = CLng(t.GetValue(i, "Translation_BOID"))
        If l = ConfigurationInfo.BusinessObjectInfos("8c3adf7f-389e-4833-8da8-2821735f367e").ID OrElse l = ConfigurationInfo.BusinessObjectInfos("36c4a51a-a5ca-42df-beea-e36eb787b30e").ID Then
          Dim ce As TranslationCache.TranslationCacheItem
          ' The caption array is sized to the translation cache's caption count before the current
          ' caption is stored separately.
          ReDim ce.m_Captions(Translation.CaptionCount - 1)
          ce.m_IsRTF = l = isRTFBOID
          ce.m_ID = CLng(t.GetValue(i, "Translation_ID"))
          ce.m_Field = CStr(t.GetValue(i, "Translation_Code"))
          ce.m_Type = CStr(t.GetValue(i, "Translation_Type"))
          ce.m_Hidden = CByte(t.GetValue(i, "Translation_Hidden")) <> 0
          ce.m_TempCurrentCaption = CStr(t.GetValue(i, "Translation_Caption"))
          m_TranslationCache.Add(ce, CStr(t.GetValue(i, "Translation_BusinessSolution_Guid")), False)
        End If
      Next

      ' The cache is flagged invalidated once, after all rows have been added.
      m_TranslationCache.m_invalidated = True
    End If

    ' Rebuilds cache entries for queued items that still exist; a failure on one item is swallowed
    ' so the rest are still processed, and the queue is then emptied.
    If ConfigurationInfo.BusinessObjectInfos.m_UpdateItemCache.Count > 0 Then
      For Each Row As DictionaryEntry In ConfigurationInfo.BusinessObjectInfos.m_UpdateItemCache
        Try
          If ConfigurationInfo.BusinessObjectInfos.Exists(CLng(Row.Key)) Then
            ConfigurationInfo.BusinessObjectInfos.Item(CLng(Row.Key)).CreateCacheEntries()
          End If
        Catch ex As Exception
          'Do not throw
        End Try
      Next
      ConfigurationInfo.BusinessObjectInfos.m_UpdateItemCache.Clear()
    End If

    ' Collects the IDs of items whose cached properties changed, rebuilding entries for any still
    ' queued. It then clears the set and refreshes the Cache for those IDs before writing the
    ' cache file.
    If Not ConfigurationInfo.BusinessObjectInfos.m_CachedPropsChangedItems.Count() = 0 Then
      Dim bocp As Hashtable = ConfigurationInfo.BusinessObjectInfos.m_CachedPropsChangedItems
      Dim Value As DictionaryEntry
      Dim ItemIDs() As Long
      ' The array holds one slot per changed item and is filled in the table's enumeration order.
      ReDim ItemIDs(bocp.Count - 1)
      Dim idx As Integer = 0
      For Each Row As DictionaryEntry In bocp
        Value = Row
        Dim boi As BusinessObjectInfo = CType(Value.Value, BusinessObjectInfo)
        If ConfigurationInfo.BusinessObjectInfos.m_UpdateItemCache.ContainsKey(boi.ID) Then
          boi.CreateCacheEntries()
          ConfigurationInfo.BusinessObjectInfos.m_UpdateItemCache.Remove(boi.ID)
        End If
        ItemIDs(idx) = boi.ID
        idx += 1
      Next
      ConfigurationInfo.BusinessObjectInfos.m_CachedPropsChangedItems.Clear()
      UpdateCache(ItemIDs, "", prog, -1, -1)
      m_Cache.SaveFile()
    End If

  End Sub

  Private Sub UpdateUser()
    User.UpdateUser()
  End Sub
#End Region

#Region " Other Stuff"

  ''' <summary>
  ''' Builds a select expression that yields the first non-empty column among PropName plus a
  ''' two-digit language number, in the order of Languages. Only adjacent duplicate languages are
  ''' skipped, and MaxLanguagesToCheck caps the last index checked, not the count. If BOInfo is
  ''' given, columns it does not define are left out.
  ''' </summary>
  Public Function GetLanguageSQL(ByVal PropName As String, ByVal Languages() As Integer, Optional ByVal FallbackValue As String = "", Optional ByVal ColumnName As String = "", Optional ByVal MaxLanguagesToCheck As Integer = 0, Optional ByVal BOInfo As BusinessObjectInfo = Nothing) As String

    Dim SQL As String = ""
    Dim i As Integer
    Dim LastLanguage As Integer = Languages.GetUpperBound(0)
    Dim lang As Integer
    Dim FieldName As String
    Dim CheckField As String

    If MaxLanguagesToCheck > 0 Then LastLanguage = Math.Min(MaxLanguagesToCheck, LastLanguage)

    ' This branch tests only for NULL, so empty strings count as values, and no fallback is
    ' appended.
    If DBHelper.DBProduct = DBProduct.Cache Then

      SQL = "CASE "

      For i = 0 To LastLanguage
        lang = Languages(i)
        If i <= 0 OrElse lang <> Languages(i - 1) Then
          FieldName = Format(lang, "00")
          CheckField = PropName & FieldName
          If BOInfo Is Nothing OrElse BOInfo.PropertyInfos.KeyExists(CheckField) Then
            SQL &= " WHEN (" & CheckField & " IS NOT NULL) THEN " & CheckField
          End If
        End If
      Next i

      SQL &= " END "

    Else

      ' With PropName "Name" and Languages {1, 2}, the result is COALESCE over Name01 and then
      ' Name02, each with '' turned into NULL, then the fallback, aliased AS Name01.
      SQL = "COALESCE ("

      For i = 0 To LastLanguage
        lang = Languages(i)
        If i <= 0 OrElse lang <> Languages(i - 1) Then
          FieldName = Format(lang, "00")
          CheckField = PropName & FieldName
          If BOInfo Is Nothing OrElse BOInfo.PropertyInfos.KeyExists(CheckField) Then
            SQL &= "CASE WHEN (" & CheckField & " LIKE '') THEN NULL ELSE " & CheckField & " END,"
          End If
        End If
      Next i

      ' The fallback literal comes from CDBStr and is always the last COALESCE argument.
      SQL &= CDBStr(FallbackValue)
      SQL &= ")"

    End If

    SQL &= " AS "

    ' Without a column name, the alias is PropName plus the first language's two-digit number.
    If ColumnName = "" Then
      SQL &= PropName & Format(Languages(0), "00")
    Else
      SQL &= ColumnName
    End If

    Return SQL

  End Function

  ''' <summary>
  ''' True from an ItemLocked event until the matching ItemUnlocked for that item on this portal.
  ''' </summary>
  Public Function IsLocked(ByVal ItemID As Long) As Boolean
    Return m_lockedItems.ContainsKey(ItemID)
  End Function

  Private Sub m_App_ItemLocked(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo) Handles m_App.ItemLocked
    ' Events come from the shared application, so a portal that is not the active one ignores them
    ' and keeps no lock state.
    If Object.ReferenceEquals(Me, Application.Portal) = False Then Return
    ' A repeated lock for the same item overwrites the stored business object ID.
    m_lockedItems(ItemID) = boi.ID
    ' The lock-state refresh for open items is run through Application.Invoke.
    If m_UpdateLockState Then Application.Invoke(Sub() UpdateItemLockstate(ItemID), Nothing)
  End Sub

  Private Sub HandleItemUpdated(ItemID As Long, boi As BusinessObjectInfo) Handles m_App.ItemUpdated
    If Object.ReferenceEquals(Me, Application.Portal) = False Then Return


    ' Only open items shown under the same business object as the updated one re-read their
    ' properties.
    For Each bi In Application.BusinessItems().OpenBusinessItems(ItemID)
      If bi.BusinessObject.ID = boi.ID Then bi.UpdateProperties(False)
    Next
  End Sub

  Private Sub m_App_ItemUnlocked(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo) Handles m_App.ItemUnlocked
    If Object.ReferenceEquals(Me, Application.Portal) = False Then Return
    'call update lockstate
    m_lockedItems.Remove(ItemID)

    ' After an unlock, open and unreserved items are revisited. Under pessimistic locking the
    ' first one that obtains a reservation through Lock keeps it, and later ones are marked
    ' locked. Under optimistic locking each is shown as not locked, and errors on one item do not
    ' stop the others.
    If m_UpdateLockState Then
      Dim openItems() As BusinessItem = Application.BusinessItems().OpenBusinessItems(ItemID)
      Dim b0 As BusinessItem
      Dim blnHasReservation As Boolean = False
      For Each b0 In openItems
        Try
          If b0.IsClosed = False AndAlso b0.m_Reserved = False Then
            'reserve if we have none
            If blnHasReservation = False AndAlso boi.LockMethod = ItemLockMethod.Pessimistic Then
              b0.m_Locked = False
              If b0.IsPessimisticLockingEnabled Then b0.Lock()
              blnHasReservation = b0.m_Reserved
            ElseIf blnHasReservation = False AndAlso boi.LockMethod = ItemLockMethod.Optimistic Then
              b0.m_Locked = False
              b0.UpdateLockState() 'we just treat our self as not locked and show the user that the item is currently not checked out 
            Else
              b0.m_Locked = True
              b0.UpdateLockState()
            End If
            If b0.Host IsNot Nothing Then b0.CheckReadOnly()
          End If
        Catch ex As Exception

        End Try
      Next
    End If

  End Sub

  ''' <summary>
  ''' The memo key is the entry GUID plus "." plus the user ID. A hit returns at once, and a miss on
  ''' an entry not in the Cache, or any error, returns "" without memoizing.
  ''' </summary>
  Private Function GetRegistryEntryValue(ByVal EntryGuid As String, ByVal UserID As Long) As String
    Dim key = EntryGuid & "." & UserID
    Dim v = m_htRegCache(key)

    If v Is Nothing = False Then Return CType(v, String)
    Try

      'Well, try to get it
      'If we already loaded the required registry values then 
      'we will find it in the cache
      'Otherwise ... sigh, query the user registry values
      If Cache.IsCached(EntryGuid) Then
        Dim cci As Cache.CacheItem = Cache.GetCacheItem(EntryGuid)
        Dim UserRegId As Long
        Dim PropIndexRegEntryId As Integer
        Dim PropIndexUserId As Integer
        Dim PropIndexValue As Integer
        Dim UserValue As String
        Dim GlobalValue As String
        Dim valueCI As Cache.CacheItem
        Dim ItemIds() As Long

        ' Finds the business object whose cached rows hold registry values, and the indices of the
        ' entry, user and value fields within those rows.
        UserRegId = GetItemIDbyGUID("e4d0ec4a-a166-4b54-94c8-e66de76da9cf")
        PropIndexRegEntryId = Cache.GetCacheFieldIndex(UserRegId, "UserRegistryEntry_RegistryEntry_ID")
        PropIndexUserId = Cache.GetCacheFieldIndex(UserRegId, "UserRegistryEntry_User_ID")
        PropIndexValue = Cache.GetCacheFieldIndex(UserRegId, "UserRegistryEntry_Value")
        UserValue = ""
        ItemIds = Cache.GetCachedIDs(UserRegId)

        ' A row with an empty or "0" user ID is the global value and serves as the fallback. A row
        ' for the requested user wins and ends the scan, and UserID 0 stops at the first global
        ' row.
        For Each valueItemId As Long In ItemIds
          valueCI = Cache.GetCacheItem(valueItemId)
          If CType(valueCI.Values(PropIndexRegEntryId), Long) = cci.ID Then
            Dim crtUserId As String
            crtUserId = valueCI.Values(PropIndexUserId)
            If crtUserId = "" OrElse crtUserId = "0" Then 'Global Value   
              UserValue = valueCI.Values(PropIndexValue)
              If UserID = 0 Then
                Exit For '0 Means pioneer start
              End If
            ElseIf UserID <> 0 AndAlso CLng(crtUserId) = UserID Then
              UserValue = valueCI.Values(PropIndexValue)
              Exit For
            End If
          End If
        Next
        ' The chosen value passes through ValidateRegistryValue before being memoized and
        ' returned.
        GlobalValue = ValidateRegistryValue(cci.ID, UserValue, True)
        m_htRegCache(key) = GlobalValue
        Return GlobalValue
      End If
    Catch
    End Try
    Return ""
  End Function

  ' RegistryEntry is declared in Portal.RegistryAndItemInfo.vb (readable and writable); this read-only repeat is
  ' left out of the build.
#If PORTAL_MEMBERS_REPEATED Then
  Public ReadOnly Property RegistryEntry(ByVal EntryGuid As String) As String
    Get
      Try
        Return GetRegistryEntryValue(EntryGuid, User.ID)

      Catch
        Return ""
      End Try
    End Get
  End Property
#End If


#End Region

End Class
End Namespace
