' Runs two separate jobs of the Portal: queueing and dispatching local server events, and
' importing and exporting items. Callers post events through PostServerEvent or
' PostLocalServerEvent, or queue a batch with RaiseLocalServerEvents, which stores it in
' m_LocalEvents under a lock. A background thread polls that queue every 500 ms and, when it is
' not empty, hands RaiseLocalEventsCB to Application.Invoke. That callback drains every queued
' batch into one list for RaiseLocalServerEventsCB, which cancels matching lock/unlock pairs,
' dispatches each event, refreshes updated items and raises ServerEventUpdateComplete. Import
' reads a decrypted export stream, opens or creates the item, saves it and passes its custom data
' back to the item.
Imports System.Reflection
Imports System.Collections
Imports System.Collections.Specialized

Imports OblaTec.BW2Global
Imports OblaTec.BW2Global.Security
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Client.SingleSignOn

Imports Nortavex.Shared.API

Partial Public Class Portal
  Implements IDisposable

  ''' <summary>
  ''' Every optional ID defaults to Long.MaxValue, and the event targets TargetType.All.
  ''' RaiseLocalServerEventsCB skips the business-object refresh when the BOID is Long.MaxValue.
  ''' </summary>
  Public Sub PostServerEvent(ByVal dbs As DBScript, ByVal eventtype As ServerEventEnum, Optional ByVal Item_ID As Long = Long.MaxValue, Optional ByVal Item_BOID As Long = Long.MaxValue, Optional ByVal Source_ID As Long = Long.MaxValue, Optional ByVal Destination_ID As Long = Long.MaxValue, Optional ByVal filter As String = "", Optional ByVal eventData As String = "")
    Dim se As New ServerEventInfo(eventtype, Item_ID, Item_BOID, Source_ID, Destination_ID, filter, eventData)
    PostServerEvent(dbs, se, ServerEventContext.TargetType.All)
  End Sub

  ''' <summary>
  ''' Same as PostServerEvent, but Item_ID is an Object defaulting to Nothing, and the event goes
  ''' only to TargetType.OnlyClient.
  ''' </summary>
  Public Sub PostLocalServerEvent(ByVal dbs As DBScript, ByVal eventtype As ServerEventEnum, Optional ByVal Item_ID As Object = Nothing, Optional ByVal Item_BOID As Long = Long.MaxValue, Optional ByVal Source_ID As Long = Long.MaxValue, Optional ByVal Destination_ID As Long = Long.MaxValue, Optional ByVal filter As String = "", Optional ByVal eventData As String = "")
    Dim se As New ServerEventInfo(eventtype, Item_ID, Item_BOID, Source_ID, Destination_ID, filter, eventData)
    PostServerEvent(dbs, se, ServerEventContext.TargetType.OnlyClient)
  End Sub

  ''' <summary>
  ''' An empty list returns at once. The batch is copied into a new ArrayList, so later changes to
  ''' the caller's list do not touch the queue. The events themselves are shared, though, and any
  ''' undated one is stamped with Now here. Any exception is swallowed, and because the Add is the
  ''' last step, a failure queues nothing.
  ''' </summary>
  Friend Sub RaiseLocalServerEvents(ByVal selist As ArrayList)
    If selist.Count = 0 Then Exit Sub
    Try
      Dim poselist As New ArrayList
      Dim se As ServerEvent
      For Each serverevent As ServerEvent In selist
        se = serverevent
        If se.ServerEvent_Date = Date.MinValue Then
          se.ServerEvent_Date = Now
        End If
        poselist.Add(se)
      Next
      ' Producers, the polling thread and the UI callback all touch m_LocalEvents, so every access
      ' locks it.
      SyncLock m_LocalEvents
        m_LocalEvents.Add(poselist)
      End SyncLock
    Catch e As Exception
    End Try
  End Sub

  ''' <summary>
  ''' The loop lives only while m_LocalEventsThread points at this thread. Clearing or replacing
  ''' that field stops it within about 500 ms. The field is checked again after the sleep, so a
  ''' thread that has been replaced never invokes the callback.
  ''' </summary>
  Private Sub LocalEventsThreadMethod()
    Threading.Thread.CurrentThread.Name = "BW2 Local Events Background Thread"
    Do While m_LocalEventsThread Is Threading.Thread.CurrentThread
      Threading.Thread.Sleep(500)
      If m_LocalEventsThread Is Threading.Thread.CurrentThread Then
        Dim Count As Integer
        SyncLock m_LocalEvents
          Count = m_LocalEvents.Count
        End SyncLock
        ' The count is taken under the lock, but the lock is released before Invoke, so producers
        ' are not held up while the callback runs.
        If Count > 0 Then
          ' As a Static local, the invoker is built on the first pass and reused on every later
          ' pass.
          Static invoker As New MethodInvoker(AddressOf RaiseLocalEventsCB)
          Application.Invoke(invoker, Nothing)
        End If
      Else
        Exit Sub
      End If
    Loop
  End Sub

  ''' <summary>
  ''' Locking Application keeps the drain from running twice at once. remaining is a snapshot of the
  ''' number of queued batches. The inner loop merges every batch still queued into the first one,
  ''' and each removal counts down. Example: with 3 batches queued, the first removal makes
  ''' remaining 2 and the inner loop takes the other two, leaving 0, so the outer loop ends after
  ''' one dispatch. Batches queued after the snapshot are merged too and push remaining below zero.
  ''' The logged count is the snapshot, 3.
  ''' </summary>
  Private Sub RaiseLocalEventsCB()
    SyncLock Application
      Dim count As Integer = 0
      Dim runTime As DateTime
      If LogGetTables Then
        runTime = Now
      End If
      Try
        ' Paired with NoHourglassDec in the Finally, so the counter is restored even when dispatch
        ' throws.
        Application.NoHourglassInc()                                      ' dont show hourglass while executing local eventsCB
        Dim remaining As Integer
        SyncLock m_LocalEvents
          remaining = m_LocalEvents.Count
        End SyncLock
        count = remaining
        Do While remaining > 0
          Dim poselist As ArrayList
          SyncLock m_LocalEvents
            ' The merge appends into the list built by RaiseLocalServerEvents, which only the
            ' queue holds, so changing it in place affects no caller.
            poselist = CType(m_LocalEvents(0), ArrayList)
            m_LocalEvents.RemoveAt(0)
            remaining -= 1
            Do While m_LocalEvents.Count > 0        ' read even more events
              poselist.AddRange(CType(m_LocalEvents(0), ArrayList))
              m_LocalEvents.RemoveAt(0)
              remaining -= 1
            Loop
          End SyncLock
          ' A failing batch is swallowed, so the Finally bookkeeping and the timing log still run.
          Try
            RaiseLocalServerEventsCB(poselist)
          Catch
          End Try
        Loop
      Finally
        If Not Application Is Nothing Then
          Application.NoHourglassDec()
        End If
        ' runTime is set only when LogGetTables is on, so the timing is measured only in that
        ' case.
        If LogGetTables Then
          Dim dt As DateTime = Now
          Trace.LogTiming(Format(dt, "HH:mm:ss.ffff") + " RaiseLocalEventsCallback Sync (" & CStr(count) & ")", CInt(dt.Subtract(runTime).TotalMilliseconds))
        End If
      End Try
    End SyncLock
  End Sub

  ''' <summary>
  ''' The first pass cancels out lock/unlock pairs within the batch. A LockEvent is remembered by
  ''' item ID, with its list index, only if m_lockedItems does not already hold that item. A later
  ''' UnlockEvent for a remembered item marks both indexes for removal. Example: [Lock A, Update A,
  ''' Unlock A] with A not yet locked gives indexes 0 and 2, and only Update A is dispatched. The
  ''' unlock of an item that was already locked is kept.
  ''' </summary>
  Private Sub RaiseLocalServerEventsCB(ByVal selist As ArrayList)
    Dim serverevent As ServerEvent                                ' current event

    ' remove dupe client events
    Dim eventcount As Integer = 0
    Dim lockedItems As Hashtable
    Dim oposlocked As ArrayList

    For io As Integer = 0 To selist.Count - 1   ' check list for events
      serverevent = CType(selist(io), ServerEvent)
      Select Case serverevent.ServerEvent_Type_ID
        Case ServerEventEnum.LockEvent
          If Not Me.m_lockedItems.ContainsKey(serverevent.ServerEvent_Item_ID) Then
            If lockedItems Is Nothing Then lockedItems = New Hashtable
            lockedItems(serverevent.ServerEvent_Item_ID) = io
          End If
        Case ServerEventEnum.UnlockEvent
          If Not lockedItems Is Nothing Then
            If lockedItems.ContainsKey(serverevent.ServerEvent_Item_ID) Then
              If oposlocked Is Nothing Then oposlocked = New ArrayList
              oposlocked.Add(lockedItems(serverevent.ServerEvent_Item_ID))
              oposlocked.Add(io)
              lockedItems.Remove(serverevent.ServerEvent_Item_ID)
            End If
          End If
      End Select
    Next io

    ' remove locks with unlocks
    Dim io2 As Integer
    If Not oposlocked Is Nothing Then
      ' Indexes are sorted ascending and removed from the end, so each removal leaves the lower
      ' indexes still to be removed valid.
      oposlocked.Sort()
      For io2 = oposlocked.Count - 1 To 0 Step -1
        selist.RemoveAt(CInt(oposlocked(io2)))
      Next io2
    End If

    Dim localbos As Hashtable
    If selist.Count > 0 Then
      For Each serverevent In selist
        Try
          If LogServerEvents Then
            Dim dt As DateTime = Now
            Console.Out.WriteLine(Format(dt, "HH:mm:ss.ffff") & " LocalServerEvent: " & CType(serverevent.ServerEvent_Type_ID, ServerEventEnum).ToString & " " & CStr(serverevent.ServerEvent_Item_ID) & " BOID=" & Cache.GetItemTextMedium(serverevent.ServerEvent_Item_BOID) & " Source=" & Cache.GetItemTextMedium(serverevent.ServerEvent_Source_ID) & " Item=" & Cache.GetItemTextMedium(serverevent.ServerEvent_Item_ID))
            Console.Out.Flush()
          End If
          ' eventcount grows only when HandleServerEvent returns without throwing. A failure is
          ' traced and the loop goes on with the next event.
          HandleServerEvent(serverevent)
          eventcount += 1
          ' Update events and type IDs 1024 through 4095 inclusive record item-to-BOID. A later
          ' event for the same item overwrites the entry, so each item is refreshed once.
          If serverevent.ServerEvent_Type_ID = ServerEventEnum.UpdateEvent OrElse (serverevent.ServerEvent_Type_ID >= 1024 AndAlso serverevent.ServerEvent_Type_ID <= 4095) Then
            If localbos Is Nothing Then localbos = New Hashtable
            localbos(serverevent.ServerEvent_Item_ID) = serverevent.ServerEvent_Item_BOID
          End If
        Catch exp As Exception
          Trace.BW2Trace(exp, Me)
        End Try
      Next serverevent

      ' The refresh and the completion event happen only if at least one event was handled without
      ' an exception.
      If eventcount > 0 Then

        ' update iteminfos of businessobjects with change
        If Not localbos Is Nothing Then
          Dim d As IDictionaryEnumerator = localbos.GetEnumerator
          Do While d.MoveNext
            Dim de As DictionaryEntry = CType(d.Current, DictionaryEntry)
            Try
              Dim itemboid As Long = CLng(de.Value)
              ' Long.MinValue and Long.MaxValue BOIDs mean no business object is known, so there
              ' is nothing to look up.
              If Not itemboid = Long.MinValue AndAlso Not itemboid = Long.MaxValue Then
                Dim boinfo As BusinessObjectInfo = ConfigurationInfo.BusinessObjectInfos(itemboid)
                Me.HandleItemUpdated(CLng(de.Key), boinfo)
              End If
            Catch exp As Exception
              Trace.BW2Trace(exp, Me)
            End Try
          Loop
        End If
        ' end

        Try                                         ' send complete event
          RaiseEvent ServerEventUpdateComplete()
        Catch exp As Exception
          Trace.BW2Trace(exp, Me)
        End Try
      End If
    End If
  End Sub

  ''' <summary>
  ''' The leading Int32 of the file is read and dropped before the stream overload runs, with
  ''' overwrite on and Close on. The item it returns is therefore already closed.
  ''' </summary>
  Public Sub Import(ByVal Filename As String, ByVal ReferenceItem As BusinessItem)
    Using br As System.IO.BinaryReader = GetExportedItemFileReader(Filename)
      br.ReadInt32()
      Me.Import(br, ReferenceItem, True, , True)
    End Using
  End Sub

  ''' <summary>
  ''' The whole file is read into memory and decrypted with CryptoProvider and a fixed key string,
  ''' then wrapped in a read-only MemoryStream. The file itself is closed before returning, and the
  ''' caller must dispose the reader. Any failure comes back as a plain Exception whose message
  ''' starts with "unable to import: ", so the original exception type is lost.
  ''' </summary>
  Public Function GetExportedItemFileReader(ByVal fileName As String) As System.IO.BinaryReader

    Dim s As System.IO.Stream = Nothing
    Try
      Using fs As New System.IO.FileStream(fileName, System.IO.FileMode.Open, System.IO.FileAccess.Read)
        Dim b(CInt(fs.Length - 1)) As Byte
        fs.Read(b, 0, b.Length)

        ' decoding
        Dim cp As New CryptoProvider
        b = cp.Decrypt(b, "Export/Import")
        s = New System.IO.MemoryStream(b, False)
      End Using
    Catch e As Exception
      Throw New Exception("unable to import: " & e.Message)
    End Try

    Return New System.IO.BinaryReader(s)

  End Function

  ''' <summary>
  ''' The stream must hold, in order, an Int32 app version (ignored), the business-object GUID
  ''' string, a serialized Table, an Int32 length and that many custom-data bytes. All of these are
  ''' read before the GUID is validated.
  ''' </summary>
  Public Function Import(ByVal br As System.IO.BinaryReader, ByVal ReferenceItem As BusinessItem, Optional ByVal OverwriteExisting As Boolean = True, Optional ByVal Copy As Boolean = False, Optional ByVal Close As Boolean = False) As BusinessItem

    br.ReadInt32() ' AppVersion
    ' item
    Dim item_boguid As String = br.ReadString
    Dim table As Table = New Table
    table.CreateFromBinaryReader(br)
    Dim item_guid As String = CType(table.GetValue(0, "Item_Guid"), String)
    Trace.Log("importing: " + item_guid + "@" + item_boguid + " overwrite=" + CStr(OverwriteExisting), ReferenceItem)

    Dim datalength As Integer = br.ReadInt32()
    ' Rejects a negative length, and on seekable streams a length longer than the bytes left.
    ' Example: length 100, position 90, datalength 20 throws, because 20 is more than 10. A length
    ' of 0 makes an empty array.
    If datalength < 0 OrElse (br.BaseStream.CanSeek AndAlso datalength > br.BaseStream.Length - br.BaseStream.Position) Then Throw New BW2Exception("invalid customdata length")
    Dim customdata(datalength - 1) As Byte
    br.Read(customdata, 0, datalength)

    If Me.ConfigurationInfo.BusinessObjectInfos.Exists(item_boguid) = False Then Throw New BW2Exception("unknown businessobject-guid")

    Dim importitem As BusinessItem

    ' item vorhanden
    If Copy = False Then
      Try
        importitem = ReferenceItem.OpenItem(item_guid, table, BusinessItem.OpenStyle.OpenForWrite, False)
      Catch
      End Try
    End If

    ' new item anlegen
    If importitem Is Nothing Then
      Try
        importitem = ReferenceItem.CreateItem(item_boguid, table, False, Nothing, Nothing, False, Nothing)
        ' The created item takes the GUID from the imported table. Setting m_OldValue to match
        ' makes Item_Guid look unchanged.
        importitem.m_GUID = CType(table.GetValue(0, "Item_Guid"), String)
        importitem.Properties("Item_Guid").m_Value = CType(table.GetValue(0, "Item_Guid"), String)
        importitem.Properties("Item_Guid").m_OldValue = importitem.Properties("Item_Guid").m_Value
      Catch
      End Try

      ' update existing
    Else
      ' Both rejection paths close the opened item before throwing, so no write-opened item is
      ' left behind.
      If OverwriteExisting = False Then
        importitem.Close()
        Throw New ArgumentException("item already exists !")
      End If
      If Not importitem.BusinessObject.GUID = item_boguid Then
        importitem.Close()
        Throw New Exception("invalid businessobject-guid !")
      End If
    End If

    ' Catches a failed creation, whose exception was swallowed above.
    If importitem Is Nothing Then Throw New BW2Exception("unable to import")

    ' OnBeforeSaveImport runs before Save, and CallOnImport runs only after Save, so the custom
    ' data is applied to a stored item.
    importitem.OnBeforeSaveImport()

    importitem.Save()

    ' import customdata
    If datalength > 0 Then
      Dim ms As New System.IO.MemoryStream(customdata)
      Dim cbr As New System.IO.BinaryReader(ms)
      Try
        importitem.CallOnImport(cbr)
      Catch e As Exception
        ' Custom-data failures are traced, not thrown, so the saved item is still returned.
        importitem.Portal.m_Trace.BW2Trace(e, Me)
      End Try
      cbr.Close()
      ms.Close()
    End If

    ' Without Close, the caller owns the open item and must close it.
    If Close Then
      importitem.Close()
    End If

    Return importitem
  End Function


  ''' <summary>
  ''' Works only for databound objects. Properties outside tbw2items are sorted into groups. ID
  ''' properties add their table to the FROM list and their column to the join. BOID properties are
  ''' collected by name. tID properties with a browse GUID, except File_Folder_ID and
  ''' File_Owner_User_ID, go into postaddprop. A tGUID property browsing one fixed GUID becomes the
  ''' column for the SolutionGuid filter. Every property's table is recorded in propertytables.
  ''' </summary>
  Friend Sub ExportAllAttachmentItemsNEW(ByVal boi As BusinessObjectInfo, ByVal bw As System.IO.BinaryWriter, Optional ByVal AdditionalWhere As String = "", Optional ByVal SolutionGuid As String = "")

    If (boi.Type <> BusinessObjectInfo.ObjectType.Databound) Then Throw New ArgumentException("Unable to export data for Overviews")

    Dim tables As String = ""
    Dim Idproperties As String = ""
    Dim boidproperties As String = ""
    Dim postaddprop As String = ""
    Dim propertytables As New Hashtable
    Dim idpropertiesvalues As New Hashtable
    Dim propertiesWithBrowseGuid As New Hashtable
    Dim i As Integer
    Dim solutionguidfieldname As String = ""
    For i = 0 To boi.PropertyInfos.Count - 1
      With boi.PropertyInfos(i)
        If Not String.Equals(.m_Table, "tbw2items", StringComparison.InvariantCultureIgnoreCase) Then
          If .m_PropertyType = Infos.PropertyInfo.PropertyTypeEnum.ID Then
            Idproperties &= "," & .m_Name
            idpropertiesvalues(.m_Table) = .m_Name
            tables &= "," & .m_Table
          ElseIf .m_PropertyType = Infos.PropertyInfo.PropertyTypeEnum.BOID Then
            boidproperties &= "," & .m_Name
          ElseIf .m_BrowseGUID <> "" AndAlso .m_DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tID Then
            If Not .m_Name = "File_Folder_ID" AndAlso Not .m_Name = "File_Owner_User_ID" Then
              postaddprop &= "," & .m_Name
            End If
          ElseIf .m_BrowseGUID = "fdd6c153-1360-46b2-b4cf-6d31648c4f6c" AndAlso .m_DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tGUID Then
            solutionguidfieldname = .m_Name
          End If         ' datatyp-abfrage    
        End If         ' systemproperty-abfrage
        propertytables(.m_Name) = .m_Table
      End With        ' with
    Next i

    Dim sql As String = ""
    ' Joins tbw2Items, each ID table and tbw2FilesData, limited to items whose Item_BOID is the ID
    ' of the row carrying boi.GUID. Example: ID property Doc_ID in table tDocs adds ",tDocs" to
    ' the FROM list and " AND Doc_ID=Item_ID" below.
    sql = "SELECT * FROM tbw2Items" & tables & ", tbw2FilesData" & _
        " WHERE FileData_ID = File_FileData_ID AND Item_BOID=(SELECT Item_ID FROM tbw2Items WHERE Item_Guid='" & boi.GUID & "')"

    Dim o As IDictionaryEnumerator = idpropertiesvalues.GetEnumerator
    Do While o.MoveNext
      sql &= " AND " & CStr(o.Entry.Value) & "=Item_ID"
    Loop
    If AdditionalWhere <> "" Then
      sql &= " AND (" & AdditionalWhere & ")"
    End If
    If boi.m_ExportSQLWhere <> "" Then
      sql &= " AND (" & boi.m_ExportSQLWhere & ")"
    End If
    If solutionguidfieldname <> "" AndAlso SolutionGuid <> "" Then
      ' The SolutionGuid filter is added only when both a filter column and a GUID exist, with
      ' single quotes doubled.
      sql &= " AND (" & solutionguidfieldname & "='" & Replace(SolutionGuid, "'", "''") & "')"
    End If
    ' The case-insensitive keys go to both ReplaceSQL and ExportTable.
    Dim sqlreplacements As Hashtable = CollectionsUtil.CreateCaseInsensitiveHashtable
    sqlreplacements("Export.SolutionGuid") = SolutionGuid
    sqlreplacements("Export.BusinessObject_SolutionGuid") = boi.BusinessSolutionGUID
    sqlreplacements("Export.BusinessObject_Guid") = boi.GUID


    Dim sqlreplaced As String = Me.Application.StartItem.ReplaceSQL(sql, True, sqlreplacements, False)


    Dim itemst As Table = Me.GetTable(sqlreplaced)
    ' The query runs on the replaced SQL, but ExportTable receives the unreplaced text along with
    ' the replacements. tables.Substring(1) drops the leading comma, so at least one ID property
    ' outside tbw2items is required.
    ExportTable(itemst, sql, propertytables, tables.Substring(1), Idproperties, boidproperties, postaddprop, bw, sqlreplacements, Nothing)

  End Sub

  ''' <summary>
  ''' Builds m_ImportExportBOIDs as "(id,id,...)" from 15 fixed GUIDs plus three more, each added
  ''' only if it exists. The trailing comma is cut before the ")". m_ImportExportGuids is a fixed
  ''' quoted list of all 18 GUIDs, including the three optional ones whether or not they exist.
  ''' </summary>
  Private Sub SetItemGuids()

    m_ImportExportBOIDs = "("
    m_ImportExportBOIDs &= Me.ConfigurationInfo.BusinessObjectInfos("667ccc9e-fa23-4c67-9a15-207d7dd111ed").ID & ","
    m_ImportExportBOIDs &= Me.ConfigurationInfo.BusinessObjectInfos("6757bd16-bb73-4418-96b9-0371e087edee").ID & ","
    m_ImportExportBOIDs &= Me.ConfigurationInfo.BusinessObjectInfos("957f6f11-c47e-4237-aab4-8cf31318fd22").ID & ","
    m_ImportExportBOIDs &= Me.ConfigurationInfo.BusinessObjectInfos("fdd6c153-1360-46b2-b4cf-6d31648c4f6c").ID & ","
    m_ImportExportBOIDs &= Me.ConfigurationInfo.BusinessObjectInfos("a7c63bd7-ce6a-40c9-825c-220ea34903b1").ID & ","
    m_ImportExportBOIDs &= Me.ConfigurationInfo.BusinessObjectInfos("3231470f-6b50-41a5-827b-26280d49c25d").ID & ","
    m_ImportExportBOIDs &= Me.ConfigurationInfo.BusinessObjectInfos("c8412c54-829e-4a79-8896-dbf6b0c57851").ID & ","
    m_ImportExportBOIDs &= Me.ConfigurationInfo.BusinessObjectInfos("8d525086-cbdd-4259-8ca5-14b2ef4c15ce").ID & ","
    m_ImportExportBOIDs &= Me.ConfigurationInfo.BusinessObjectInfos("7a675a02-8611-400b-aa33-a18730be11eb").ID & ","
    m_ImportExportBOIDs &= Me.ConfigurationInfo.BusinessObjectInfos("c88b82d7-97da-4be1-95d3-268950cc8be3").ID & ","
    m_ImportExportBOIDs &= Me.ConfigurationInfo.BusinessObjectInfos("1c642167-1e80-4a0f-8524-7ddbf81bb0df").ID & ","
    m_ImportExportBOIDs &= Me.ConfigurationInfo.BusinessObjectInfos("5f78a63b-a24e-45a2-9835-aeada917f64e").ID & ","
    m_ImportExportBOIDs &= Me.ConfigurationInfo.BusinessObjectInfos("d171645c-c9f0-48e1-85b1-6f0153a7f492").ID & ","
    m_ImportExportBOIDs &= Me.ConfigurationInfo.BusinessObjectInfos("36c4a51a-a5ca-42df-beea-e36eb787b30e").ID & ","
    m_ImportExportBOIDs &= Me.ConfigurationInfo.BusinessObjectInfos("8c3adf7f-389e-4833-8da8-2821735f367e").ID & ","

    If Me.ConfigurationInfo.BusinessObjectInfos.Exists("dd3f09c5-bf99-41eb-8e80-1abd57dc6680") Then
      m_ImportExportBOIDs &= Me.ConfigurationInfo.BusinessObjectInfos("dd3f09c5-bf99-41eb-8e80-1abd57dc6680").ID & ","
    End If

    If Me.ConfigurationInfo.BusinessObjectInfos.Exists("617c0b0a-d1b2-4add-a27f-da0e2416721e") Then
      m_ImportExportBOIDs &= Me.ConfigurationInfo.BusinessObjectInfos("617c0b0a-d1b2-4add-a27f-da0e2416721e").ID & ","
    End If

    If Me.ConfigurationInfo.BusinessObjectInfos.Exists("4638ce5b-d98f-40ac-9b32-587ba981ccee") Then
      m_ImportExportBOIDs &= Me.ConfigurationInfo.BusinessObjectInfos("4638ce5b-d98f-40ac-9b32-587ba981ccee").ID & ","
    End If

    m_ImportExportBOIDs = m_ImportExportBOIDs.Substring(0, m_ImportExportBOIDs.Length - 1) & ")"


    m_ImportExportGuids = "('667ccc9e-fa23-4c67-9a15-207d7dd111ed','6757bd16-bb73-4418-96b9-0371e087edee','957f6f11-c47e-4237-aab4-8cf31318fd22','fdd6c153-1360-46b2-b4cf-6d31648c4f6c','a7c63bd7-ce6a-40c9-825c-220ea34903b1','3231470f-6b50-41a5-827b-26280d49c25d','c8412c54-829e-4a79-8896-dbf6b0c57851','8d525086-cbdd-4259-8ca5-14b2ef4c15ce','7a675a02-8611-400b-aa33-a18730be11eb','c88b82d7-97da-4be1-95d3-268950cc8be3','1c642167-1e80-4a0f-8524-7ddbf81bb0df','5f78a63b-a24e-45a2-9835-aeada917f64e','d171645c-c9f0-48e1-85b1-6f0153a7f492','36c4a51a-a5ca-42df-beea-e36eb787b30e','8c3adf7f-389e-4833-8da8-2821735f367e','617c0b0a-d1b2-4add-a27f-da0e2416721e','4638ce5b-d98f-40ac-9b32-587ba981ccee','dd3f09c5-bf99-41eb-8e80-1abd57dc6680')"


  End Sub

End Class
