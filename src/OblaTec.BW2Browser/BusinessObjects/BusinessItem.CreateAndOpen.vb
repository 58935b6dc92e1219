' Creates new business items and opens existing ones, and offers a picker over a group's business
' objects. CreateItem resolves the business object and its solution, then fills a
' BusinessItemConstructor. CreateInternal checks create permission and reserves auto-numbers
' before Application.BusinessItems.Create builds the item. OpenItemInternal checks read and write
' permission, then gathers the item record, lock state, per-table rows, user property definitions
' and attachments in one transactional DBScript. Extensions may add to that script before it runs.
' The results go into a constructor, and the item is created and raised through OnOpen and
' OnAfterOpen; on failure any lock this call inserted is released.
#Region "Imports"

Imports System.Globalization
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports Nortavex.ObjectModel
Imports OblaTec.BW2Browser.Forms

#End Region

Namespace BusinessObjects

  Partial Public Class BusinessItem
    Implements IDisposable, IntelliSensePropertyProvider, IProgressBarProvider, IControlDataProvider

#Region "Variables"

#End Region

    ''' <summary>
    ''' Returns the ID the user picked, or 0. Return Nothing in a Long function yields 0, and any
    ''' button value other than 1 or 2 falls through to the default 0.
    ''' </summary>
    Friend Function BrowseBOFromCG(ByVal CGInfo As BusinessObjectGroupInfo) As Long
      Dim b As New ListItems(False)
      Dim ss() As String = Split(CGInfo.MembersID, ",")
      ' MembersID is a comma-separated list. Entries that fail to convert to Long or that name no
      ' configured business object are skipped silently, because the lookup exception is
      ' swallowed.
      For i As Integer = 0 To ss.GetUpperBound(0)
        Dim boi As BusinessObjectInfo = Nothing
        Try
          boi = Portal.ConfigurationInfo.BusinessObjectInfos(CType(ss(i), Long))
        Catch : End Try
        If boi IsNot Nothing Then
          b.Add(boi.ID, Portal.Cache.GetItemTextMedium(boi.ID))
        End If
      Next
      Dim ms As BrowseMultiSelectItem = Me.CreateBrowseMultiSelectItem()
      ms.SetBrowseInfo(b, BusinessSolution.GUID)
      ms.ShowDialog()
      Dim Button As Integer = ms.Properties("Button").Value
      ms.Close()
      Select Case Button
        Case 1 'OK
          Return CType(b.SelectedItem.Key, Long)
        Case 2 'Cancel
          Return Nothing
      End Select
    End Function


    Public Function CreateItem(ByVal ID As Long, _
                               Optional ByVal dbs As DBScript = Nothing, _
                               Optional ByVal SuppressSubrequests As Boolean = False) As BusinessItem
      Return CreateItem(ID, Nothing, False, Nothing, dbs, SuppressSubrequests, Nothing, Nothing)
    End Function

    Friend Function CreateItem(ByVal ID As Long, _
                               ByVal CopyTable As Table, _
                               Optional ByVal DoCopy As Boolean = False, _
                               Optional ByVal ActionDefaultValues As Table = Nothing, _
                               Optional ByVal dbs As DBScript = Nothing, _
                               Optional ByVal SuppressSubrequests As Boolean = False, _
                               Optional ByVal NewItemGuid As String = Nothing, _
                               Optional ByVal context As IBusinessItemConstructionContext = Nothing) As BusinessItem

      ' An ID of 0 returns Nothing without any permission check or lookup.
      If (ID <> 0) Then

        Dim boi As BusinessObjectInfo = Nothing
        Try
          boi = Portal.ConfigurationInfo.BusinessObjectInfos(ID)
        Catch : End Try
        If boi Is Nothing Then Throw New Exception("unknown ID: " & ID)

        Dim bsi As BusinessSolutionInfo = Nothing
        If Portal.ConfigurationInfo.BusinessSolutionInfos.Exists(boi.BusinessSolutionGUID) Then
          bsi = Portal.ConfigurationInfo.BusinessSolutionInfos(boi.BusinessSolutionGUID)
        End If
        If bsi Is Nothing Then Throw New Exception("unknown Solution !")

        Dim Cortex As Portal = Nothing
        ' All three known solution types resolve to the current Portal. Any other type leaves
        ' Cortex as Nothing and ends in the exception below.
        Select Case bsi.Type

          Case BusinessSolutionInfo.BusinessSolutionType.Internal
            Cortex = Portal

          Case BusinessSolutionInfo.BusinessSolutionType.External
            Cortex = Portal

          Case BusinessSolutionInfo.BusinessSolutionType.PlatformService
            Cortex = Portal

        End Select
        If Cortex Is Nothing Then Throw New Exception("portal not found !")

        Dim BR As New BusinessItemConstructor(Me, 0)
        BR.m_CopyTable = CopyTable
        BR.m_ActionDefaultValues = ActionDefaultValues
        BR.m_BInfo = boi
        BR.m_Create = True
        BR.m_CreatingWithoutSubrequests = SuppressSubrequests
        BR.CopyContext(context)
        ' Changement du guid de l'item car l'item ramené a la même guid que l'original
        If CopyTable IsNot Nothing AndAlso Not DoCopy Then
          BR.m_GUID = CopyTable.GetValue(0, "Item_Guid")
        Else
          ' Faut initialiser un nouveau GUID :
          ' lors de la création d'un élément à partir d'un autre, s'il y a des éléments automatiques, 
          ' ce qui est généré renvoie à l'original, même si on change l'ID dans le GUID
          If NewItemGuid <> "" Then
            ' The GUID constructor throws on a malformed string and normalises a valid one to
            ' lowercase hyphenated form.
            BR.m_GUID = New Guid(NewItemGuid).ToString()
          Else
            BR.m_GUID = System.Guid.NewGuid.ToString
          End If
        End If
        BR.m_dbs = dbs

        ' Must run before Create so that the permission check, reserved auto-numbers and class
        ' GUID are already on the constructor.
        CreateInternal(BR)

        Dim bi As BusinessItem

        Try
          bi = Application.BusinessItems.Create(BR)
        Catch ex As Exception
          ' On utilise la portal courante pour la Trace car on est dans l'espace de la portal créée donc pas de trace
          m_Portal.m_Trace.BW2Trace(ex, Me)
          ' A bare Throw keeps the original stack trace after the error is logged to the current
          ' portal's trace.
          Throw
        End Try

        Return bi
      Else
        Return Nothing
      End If

    End Function

    ''' <summary>
    ''' Création interne de l'item (appel à l'acceptdata pour générer des valeurs de l'item et à la fin, appel de to_bo_create)
    ''' </summary>
    Private Sub CreateInternal(ByVal BR As BusinessItemConstructor)

      ' The create check passes item ID 0 because no item exists yet.
      If (Not Portal.User.HasPermission(BR.m_BInfo.SecurityGroupGUID, ItemPermission.Create, BR.m_BInfo, 0, Me)) Then
        Throw New BW2SecurityException("no create permission")
      End If

      Dim boi As BusinessObjectInfo = BR.m_BInfo
      Dim iProp As Integer

      ' Regarde si il y a des propriétés de type auto-number sur création.
      Dim ht As New Hashtable
      ' Collects properties stored outside tbw2Items whose names do not end in _boid and that
      ' auto-number on create with a non-blank key. Two properties with the same name would make
      ' Hashtable.Add throw.
      For iProp = 0 To boi.PropertyInfos.Count - 1
        If (boi.PropertyInfos(iProp).m_Table <> "tbw2Items" AndAlso _
            Not boi.PropertyInfos(iProp).m_Name.EndsWith("_boid", StringComparison.InvariantCultureIgnoreCase)) Then
          Dim pi As PropertyInfo = boi.PropertyInfos(iProp)
          If (pi.m_AutoNumber = PropertyInfo.AutoNumberType.OnCreate AndAlso pi.m_AutoNumberKey.Trim <> "") Then
            ht.Add(pi.m_Name, pi.m_AutoNumberKey)
          End If
        End If
      Next

      ' Si oui, les génére..
      If (ht.Count > 0) Then
        ' All counters run in one committed transaction. Each statement filters tbw2Numbers by
        ' this fixed business object's ID plus the property's key. Quotes in the key are doubled
        ' so it stays a valid SQL string literal.
        Dim boiNumbers As BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos("c8412c54-829e-4a79-8896-dbf6b0c57851")
        Dim dbs As DBScript = Portal.CreateDBScript
        dbs.AddBeginTransaction()
        dbs.AddCommitAllTransactionsOnExecute()
        Dim de As DictionaryEntry
        For Each de In ht
          Dim strFilter As String = CType(de.Value, String)
          Dim strInner As String = "" & vbNewLine _
                                          & "DECLARE @numbers TABLE(Number INT)" & vbNewLine _
                                          & "UPDATE tbw2Numbers" & vbNewLine _
                                          & "SET Number_Next = Number_Next + 1" & vbNewLine _
                                          & "OUTPUT deleted.Number_Next INTO @numbers(Number)" & vbNewLine _
                                          & "WHERE Number_BOID = " & boiNumbers.ID & " AND Number_Filter = '" & Replace(strFilter, "'", "''") & "'" & vbNewLine _
                                          & "SELECT Number FROM @numbers"
          ' Each statement increments Number_Next and returns the value it had before the
          ' increment. For example, if Number_Next is 42, the call returns 42 and leaves 43. With
          ' no matching row the result is empty.
          dbs.AddSelect("AutoNumber_" & CType(de.Key, String), strInner)
        Next
        Dim rs As ResultSet = Nothing
        Try
          rs = dbs.Execute
        Finally
          dbs.Dispose()
        End Try

        BR.m_AutoNumbers = New Hashtable
        For Each de In ht
          ' Keys are lowercased and trimmed so later lookups by property name do not depend on
          ' case. Each value is read back as a string from the result named after the property.
          BR.m_AutoNumbers.Add(CType(de.Key, String).ToLower(CultureInfo.InvariantCulture).Trim, CType(rs.GetValue("AutoNumber_" & CType(de.Key, String)), String))
        Next
      End If

      ' Each construction gets its own class GUID, which marks the instance.
      BR.m_ClassGUID = System.Guid.NewGuid.ToString

    End Sub

    Protected Overridable Sub OnOpen()
      RaiseBW2GlobalEvent("OnOpen")
    End Sub

    Protected Overridable Sub OnAfterOpen(ByVal rs As ResultSet)
      RaiseBW2GlobalEvent("OnAfterOpen", "ResultSet", rs)
    End Sub

    ''' <summary>
    ''' Lets code elsewhere in the assembly trigger the protected, overridable OnAfterOpen.
    ''' </summary>
    Friend Sub RaiseOnAfterOpen(ByVal rs As ResultSet)
      OnAfterOpen(rs)
    End Sub

#Region "Open"
    ''' <summary>
    ''' Ouvre l'item métier
    ''' </summary>
    Private Function OpenItemInternal(ByVal boi As BusinessObjectInfo, _
                                      ByVal itemId As Long, _
                                      Optional ByVal open_Style As OpenStyle = OpenStyle.OpenForWrite, _
                                      Optional ByVal copyTable As Table = Nothing, _
                                      Optional ByVal UseSecurity As Boolean = True) As BusinessItem

      ' The item starts read-only only for OpenReadOnly. The permission checks below may also
      ' downgrade other non-write styles.
      Dim readOnly_ As Boolean
      If (open_Style = OpenStyle.OpenReadOnly) Then
        readOnly_ = True
      End If

      If (UseSecurity) Then
        Try
          ' Read permission is always required. Write permission is needed unless the item opens
          ' read-only: OpenForWrite then fails, and any other style falls back to read-only.
          If (Not Portal.User.HasPermission(boi.SecurityGroupGUID, ItemPermission.Read, boi, itemId, Me)) Then
            Portal.Trace.Log("No read permission on " & boi.CurrentCaption & " for " & itemId, Me)
            Throw New BW2SecurityException("no read permission")
          End If

          If (open_Style <> OpenStyle.OpenReadOnly AndAlso Not Portal.User.HasPermission(boi.SecurityGroupGUID, ItemPermission.Write, boi, itemId, Me)) Then
            If open_Style = OpenStyle.OpenForWrite Then
              Throw New BW2SecurityException("no write permission")
            Else
              readOnly_ = True
            End If
          End If
        Catch se As BW2SecurityException
          'Auto-Related access
          Dim bAllow As Boolean = False
          ' Fallback for the business object named by this fixed GUID. Access is allowed only when
          ' the matching terpDocuments row has Document_IsAttachment set. The checks are then
          ' repeated against this item's own BusinessObject and ID, with the same read and write
          ' rules.
          If boi.ID = Portal.GetItemIDbyGUID("d7cd96a8-bd8c-484f-a0ea-35bd005f9ab8") Then
            bAllow = Portal.GetSQLValue("SELECT Document_IsAttachment FROM terpDocuments WHERE Document_ID = " & itemId)
          End If
          'Is allowed ?
          If bAllow Then
            If Not Portal.User.HasPermission(Me.BusinessObject.SecurityGroupGUID, ItemPermission.Read, BusinessObject, ID, Me) Then
              Portal.Trace.Log("No read permission on " & BusinessObject.CurrentCaption & " for " & ID, Me)
              Throw New BW2SecurityException("no read permission")
            End If
            If open_Style <> OpenStyle.OpenReadOnly AndAlso Not Portal.User.HasPermission(Me.BusinessObject.SecurityGroupGUID, ItemPermission.Write, BusinessObject, ID, Me) Then
              If open_Style = OpenStyle.OpenForWrite Then
                Throw New BW2SecurityException("no write permission")
              Else
                readOnly_ = True
              End If
            End If
          Else
            ' When the fallback does not apply, the original security exception propagates.
            Throw
          End If
        End Try
      End If

      Dim dbs As New DBScript(Me, True)
      ' On ajoute 10 secondes au timeout pour un open item (l'open item peut prendre beaucoup de temps.)
      dbs.Timeout += 10 * 1000

      ' A fresh GUID for this open. It tags the lock row this call may insert and excludes that
      ' row from the lock query.
      Dim classGUID As String = System.Guid.NewGuid.ToString

      Portal.User.SetActive(dbs)

      dbs.AddBeginTransaction()

      Dim sql As String

      ' First Part - Collect Values
      ' 1. Grab the item record 
      dbs.AddSelect("item", "SELECT * FROM tbw2Items WHERE Item_ID = " & itemId)
      ' The script checks that the fetched item record belongs to the requested business object.
      dbs.AddCheck(CheckType.NonEmpty, "[{ResultSet.item.Item_BOID}]=" & boi.ID)

      ' 2. grab the item's lock information if it exists
      If (Not readOnly_) Then
        sql = "SELECT * FROM tbw2ItemsLocks WHERE ItemLock_Item_ID = " & itemId & " AND ItemLock_InstanceGuid <> '" & classGUID & "'"
        dbs.AddSelect("lock", sql)
        dbs.AddIf(DBCondition.NonEmpty, "lock")
        'grab information about who locked it
        dbs.AddSelect("lockedby", "SELECT * FROM tbw2Sessions WHERE Session_Guid = '[{ResultSet.lock.ItemLock_Session_Guid}]'")
        ' A lock is inserted only when no other lock exists and the open is for write or the
        ' object uses pessimistic locking. The lock event is posted server-wide or only locally,
        ' depending on AllowServerEventsLockUnlock.
        If (open_Style = OpenStyle.OpenForWrite OrElse boi.LockMethod = BusinessObjectInfo.ItemLockMethod.Pessimistic) Then
          dbs.AddElse()
          sql = "INSERT INTO tbw2ItemsLocks (ItemLock_InstanceGuid, ItemLock_Item_ID, ItemLock_Item_BOID, ItemLock_Session_Guid) VALUES ( '" & classGUID & "', " & itemId & ", " & boi.ID & ", '" & Replace(Portal.m_SessionGuid, "'", "''") & "' )"
          dbs.AddSQL(sql)
          If (boi.AllowServerEventsLockUnlock) Then
            m_Portal.PostServerEvent(dbs, ServerEventEnum.LockEvent, itemId, boi.ID, Portal.User.ID, Long.MaxValue, "", "")
          Else
            m_Portal.PostLocalServerEvent(dbs, ServerEventEnum.LockEvent, itemId, boi.ID, Portal.User.ID, Long.MaxValue, "", "")
          End If
        End If
        dbs.AddEndIf()
      End If

      ' process all valid tables associated with the business object
      Dim subtables() As String = Split(boi.Tables.ToLower(CultureInfo.InvariantCulture), ";")
      Dim p2 As String, i As Integer, iProp As Integer
      For i = 0 To subtables.GetUpperBound(0)
        ' 3. grab each table associated with this business object
        Dim sb As New System.Text.StringBuilder
        For iProp = 0 To boi.PropertyInfos.Count - 1
          If (String.Equals(boi.PropertyInfos(iProp).m_Table, subtables(i), StringComparison.InvariantCultureIgnoreCase)) Then
            Dim propName As String = boi.PropertyInfos(iProp).m_Name
            If (sb.Length > 0) Then
              sb.Append(",")
            Else
              ' p2 takes the prefix up to and including the first underscore of the table's first
              ' property. For example, Abc_Name gives Abc_. The column list only serves to tell
              ' whether the table has any property.
              Dim i2 As Integer = propName.IndexOf("_")
              If (i2 > 0) Then p2 = propName.Substring(0, i2 + 1)
            End If
            sb.Append(propName)
          End If
        Next
        If (sb.Length > 0 AndAlso p2.Length > 0) Then
          ' The table's row is selected by its configured prefix plus ID. For example, prefix Abc_
          ' and item 42 give Abc_ID = 42. The result is stored as table_i, matching the index in
          ' subtables.
          sql = "SELECT * FROM " & subtables(i) & " WHERE " & Portal.ConfigurationInfo.GetTableInfo(subtables(i)).Prefix & "ID = " & itemId
          dbs.AddSelect("table_" & i, sql)
        End If
      Next

      ' if the business object supports user defined properties then there is an extra record to retrieve
      Try
        ' The outer Try swallows failures such as a missing user-stream property array, so the
        ' open goes on without definitions.
        For i = 0 To boi.m_UserStreamProps.GetUpperBound(0)

          Dim fieldSource As String = boi.m_UserStreamProps(i).DefSourceField
          Dim fieldDefinition As String = boi.m_UserStreamProps(i).ParentDefinitionField
          Dim fieldStream As String = boi.m_UserStreamProps(i).ValueField

          Dim propID As String = itemId
          Try
            Dim tableName As String = boi.PropertyInfos(fieldSource).m_Table.ToLower(CultureInfo.InvariantCulture)
            Dim tableIndex As Integer
            ' Finding table index
            For tableIndex = 0 To subtables.GetUpperBound(0)
              If (String.Equals(subtables(tableIndex), tableName, StringComparison.InvariantCultureIgnoreCase)) Then Exit For
            Next
            ' By default the stream ID is the item ID. When the source field's table is found, it
            ' becomes a placeholder for that field in the table_i result, which the script
            ' resolves at execution.
            propID = "[{ResultSet.table_" & tableIndex & "." & fieldSource & "}]"
          Catch
          End Try
          dbs.AddSelect("UserPropsDefs_" & i, "SELECT " & fieldDefinition & " FROM tbw2ItemsPropertyStreams WHERE ItemPropertyStream_ID=" & propID)

        Next
      Catch
      End Try

      ' Attachments are fetched only for a real item when AutoFillAttachments is on. An empty SQL
      ' string from the attachment manager skips them.
      If itemId <> 0 AndAlso Me.AutoFillAttachments Then
        sql = Portal.Application.FileManager.AttachmentManager.OnGetAttachedItemsSQL(itemId, boi)
        If sql <> "" Then
          sql = ReplaceSQL(sql, True, Nothing, True)
          dbs.AddSelect("files", sql)
        End If
      End If

      ' The three extension points below all receive the same unexecuted script, so they can add
      ' their own statements. Failures in the reflection call are swallowed, and a missing object
      ' type skips it.
      Try
        Dim typ As Type = Me.Application.BusinessItems.GetObjectType(boi.ID)
        If typ Is Nothing Then
          Exit Try
        End If
        Dim args() As Object = {itemId, boi, dbs}
        Dim ri As ReflectionInfo = New ReflectionInfo(typ, Portal, "OnOpenItemInternal", args)
        ri.CallRecursive()
      Catch
      End Try

      InvokeItemExtenderSharedMethod(boi, "OnOpenItemInternal", New Object() {itemId, boi, dbs})

      Dim bgev As New BW2GlobalEvent("OnOpenItemInternal", Portal)
      bgev("ItemID") = itemId
      bgev("BusinessObjectInfo") = boi
      bgev("DBScript") = dbs
      bgev.Raise()

      dbs.AddCommitAllTransactionsOnExecute()

      Try
        Dim rs As ResultSet = Nothing
        Try
          ' The script is disposed right after it executes. Only the returned result set is used
          ' from here on.
          rs = dbs.Execute
        Finally
          dbs.Dispose()
        End Try

        Dim BR As New BusinessItemConstructor(Me, itemId)
        BR.m_Create = False
        BR.m_CopyTable = copyTable
        BR.m_ReadOnly = readOnly_
        BR.m_OpenStyle = open_Style

        Dim bl As Boolean = False
        ' Locked means the lock query found a row held by another instance.
        BR.m_Locked = Not bl AndAlso rs.HasData("lock")

        ' In write or pessimistic mode, a foreign lock blocks OpenForWrite. Without a foreign
        ' lock, a non-read-only open has inserted its own lock and is marked Reserved, so failures
        ' below must release it.
        If (open_Style = OpenStyle.OpenForWrite OrElse boi.LockMethod = BusinessObjectInfo.ItemLockMethod.Pessimistic) Then
          If (BR.m_Locked) Then
            If (open_Style = OpenStyle.OpenForWrite) Then
              Throw New BW2SecurityException("Open for write not allowed on locked object")
            End If
          Else
            If Not (readOnly_) Then
              BR.m_Reserved = True
            End If
          End If
        End If

        BR.m_GUID = rs.GetValue("item", "Item_Guid").ToString
        BR.m_BInfo = boi
        BR.m_ClassGUID = classGUID
        ' Builds a case-insensitive description of the lock holder. Lock row columns go under
        ' their own names and session columns under Original. plus the name. Integer columns, or
        ' those with type code 0, also get the cached item's caption under the plain name.
        If (BR.m_Locked AndAlso rs.HasData("lockedby")) Then
          Dim ht As IDictionary(Of String, Object) = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
          Dim tb As Table = rs.GetTable("lock")
          Dim cl As Columns = tb.Columns
          For iCol As Integer = 0 To cl.Count - 1
            ht.Add(cl.Column(iCol).Name, tb.GetValue(0, iCol))
          Next
          cl = Nothing
          tb = rs.GetTable("lockedby")
          cl = tb.Columns
          For iCol As Integer = 0 To cl.Count - 1
            Dim v As Object = tb.GetValue(0, iCol)
            If cl.Column(iCol).DataType = DataTypeEnum.tInteger OrElse CType(cl.Column(iCol).DataType, Byte) = 0 Then
              'Resolve caption
              If Portal.Cache.CacheExists(CType(v, Long)) Then
                Dim capt As String = Portal.Cache.GetItemTextMedium(CType(v, Long))
                ht.Add(cl.Column(iCol).Name, capt)
              End If
            End If
            ht.Add("Original." & cl.Column(iCol).Name, v)
          Next
          cl = Nothing
          BR.m_ItemLockedBy_ht = ht
        End If

        ' determine required array size for the data returned
        Dim valueLength As Integer = rs.GetTable("item").Columns.Count
        For i = 0 To subtables.GetUpperBound(0)
          Dim tbl As Table = rs.GetTable("table_" & i)
          If (tbl IsNot Nothing) Then
            valueLength += tbl.Columns.Count
          End If
        Next

        ' Table par table, récupère les valeurs dans un datacontainer générique
        ' Open item réinitialisait les champs de type numero automatique comme BI_Numero_BICF_Auto
        ' Cette valeur est maintenant recopiée systématiquement (y compris lorsque on ouvre l'item avec les valeurs de celui à partir duquel il est créé)
        ReDim BR.m_Values(valueLength - 1)
        Dim idx As Integer = 0
        ' The loop runs one step past the last subtable to read the item table last. For example,
        ' tables with 3 and 4 columns and an item table with 5 fill slots 0–2, 3–6 and 7–11. A
        ' table without rows is skipped, leaving its slots unfilled at the end.
        For i = 0 To subtables.Length

          Dim tbl As Table
          If (i < subtables.Length) Then
            tbl = rs.GetTable("table_" & i)
          Else
            tbl = rs.GetTable("item")
          End If

          If (tbl IsNot Nothing AndAlso tbl.RowCount > 0) Then
            For iProp = 0 To tbl.Columns.Count - 1
              BR.m_Values(idx).Datatype = tbl.Columns.Column(iProp).DataType
              BR.m_Values(idx).Name = tbl.Columns.Column(iProp).Name
              BR.m_Values(idx).Value = tbl.GetValue(0, iProp)
              idx += 1
            Next
          End If
        Next

        If rs.HasData("files") Then
          Dim t As Table = rs.GetTable("files")
          ' One attachment entry is made per returned row, and each is filled by the attachment
          ' manager from that row.
          ReDim BR.m_Attachments(t.RowCount - 1)
          For d As Integer = 0 To t.RowCount - 1
            BR.m_Attachments(d) = New AttachmentStruct
            Portal.Application.FileManager.AttachmentManager.OnSetAttachedItem(BR.m_Attachments(d), t, d)
          Next
        End If

        Try
          ReDim BR.m_UserPropDefs(boi.m_UserStreamProps.GetUpperBound(0))
          For i = 0 To boi.m_UserStreamProps.GetUpperBound(0)
            'Store to table item for read

            BR.m_UserPropDefs(i).Dest = "ItemPropertyStream_Definitions"


            ' A null or empty definition leaves tb unset. Non-empty bytes are loaded into a Table.
            ' Errors here are only traced, so the item still opens.
            Dim DefByte As Byte() = CType(rs.GetValue("UserPropsDefs_" & i), Byte())

            If DefByte Is Nothing OrElse DefByte.Length = 0 Then
            Else
              Dim tb As Table = New Table()
              tb.SetBytes(DefByte)
              BR.m_UserPropDefs(i).tb = tb
            End If

          Next
        Catch ex As Exception
          m_Portal.Trace.BW2Trace(ex, Me)
        End Try

        Dim bi As BusinessItem
        Try
          bi = Me.Application.BusinessItems.Create(BR)
          bi.m_OpenStyle = open_Style

          If bi.m_Reserved Then
            ' Listeners hear of the lock only after the item object exists.
            Me.Application.RaiseItemLocked(bi.ID, bi.BusinessObject)
          End If

          Try
            ' If OnOpen fails, the item is closed, with any close failure only traced, and the
            ' OnOpen exception is rethrown.
            bi.OnOpen()
          Catch exOnOpen As Exception
            'Log
            Trace(exOnOpen)
            Try
              'Close
              bi.Close()
            Catch exOnClose As Exception
              'Log close failed
              Trace(exOnClose)
            End Try
            Throw
          End Try
          ' Handlers receive the same result set that filled the item, including any statements
          ' added by extensions.
          bi.OnAfterOpen(rs)
          Return bi
        Catch ex As BW2SecurityException
          ' A security failure after the lock was taken releases that lock in a separate committed
          ' script and propagates unchanged. Unlock errors are ignored.
          If BR.m_Reserved Then
            Try
              Using ddbs As DBScript = Portal.CreateDBScript
                ddbs.AddBeginTransaction()
                ddbs.AddCommitAllTransactionsOnExecute()
                ddbs.AddUnlockItem(itemId, boi.ID)
                ddbs.Execute()
              End Using
            Catch
            End Try
          End If
          Throw
        Catch ex As Exception
          If (BR.m_Reserved) Then
            Try
              Using ddbs As DBScript = Portal.CreateDBScript
                ddbs.AddBeginTransaction()
                ddbs.AddCommitAllTransactionsOnExecute()
                ddbs.AddUnlockItem(itemId, boi.ID)
                ddbs.Execute()
              End Using
            Catch
            End Try
          End If
          ' Other failures release the lock the same way and are wrapped with the item GUID and
          ' the original message.
          Throw New BW2Exception("Unable To OpenItem: " & BR.m_GUID & " => " & ex.Message, ex)
        Finally
          ' Runs on success and failure alike, dropping the constructor's references to the info,
          ' script, values and lock data.
          BR.m_BInfo = Nothing
          BR.m_BItem = Nothing
          BR.m_dbs = Nothing
          BR.m_ItemLockedBy_ht = Nothing
          BR.m_Values = Nothing
          BR = Nothing
        End Try

      Catch se As BW2SecurityException
        ' Security exceptions, including the locked-object refusal above, pass through untraced.
        ' Other errors are traced before being rethrown.
        Throw
      Catch ex As Exception
        m_Portal.Trace.BW2Trace(ex, Me)
        Throw
      End Try
    End Function

#End Region

  End Class

End Namespace
