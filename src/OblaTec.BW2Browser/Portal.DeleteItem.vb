' Deletes a configured item and everything bound to it by building one SQL batch and running it as
' a single transaction. DeleteItem first refuses two special item kinds when other definitions
' still depend on them. It then has CollectDeleteItem fill a DeleteInfo and turns dependency or
' permission failures into translated messages. PerformDeleteInfo appends the lock, select,
' delete, mutation, event and parent-recalculation statements in a fixed order, and the caller
' executes the script. Both public entry points hold the Application lock, and CreateDeleteInfo
' lets callers prepare a DeleteInfo themselves and pass it to PerformDeleteInfo.
Imports System.Data
Imports System.Reflection
Imports System.Web
Imports Newtonsoft.Json
Imports System.Threading
Imports Nortavex.ObjectModel
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Modules
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.RegionalSettings

Partial Public Class Portal
    Implements IDisposable

    ''' <summary>
    ''' Checks run first and throw PelriVexException before any row is touched. The one exit
    ''' without deleting is a Cancel on the confirmation prompt.
    ''' </summary>
    Public Sub DeleteItem(ByVal id As Long, ByVal boi As BusinessObjectInfo, Optional ByVal AdditionalScript As Database.DBScript = Nothing, Optional ByVal CustomItems As Hashtable = Nothing)
        ' Locking Application serializes deletions across everything sharing that object.
        ' PerformDeleteInfo locks it again further down, which works because a Monitor lock is
        ' reentrant on the same thread.
        SyncLock Application
            ' For this fixed GUID, id is used as a key into BusinessObjectInfos, so the item being
            ' deleted is itself a business object definition. It is refused while other
            ' definitions depend on it.
            If boi.GUID = "6757bd16-bb73-4418-96b9-0371e087edee" Then
                Dim dPrimaryBOInfo As BusinessObjectInfo = ConfigurationInfo.BusinessObjectInfos(id)


                ' The dependency list may contain the primary definition itself and repeated
                ' entries. The loop below skips both.
                Dim oChildList As ArrayList = ConfigurationInfo.BusinessObjectInfos.GetDependencies(dPrimaryBOInfo.GUID)
                Dim ChildBOInfoList As String = ""

                ' This is used as a set keyed by GUID, so each dependent caption appears once, and
                ' its Count afterwards tells whether any real dependent exists. For example, the
                ' list [A, A, primary] gives the text "A" and a Count of 1, so the delete is
                ' refused.
                Dim oAddedCaptions As New Hashtable
                Dim oSubBOInfo As BusinessObjectInfo
                Dim oSubCaption As String
                For Each oSubBOInfo In oChildList
                    If oSubBOInfo.GUID <> dPrimaryBOInfo.GUID AndAlso Not oAddedCaptions.ContainsKey(oSubBOInfo.GUID) Then
                        oAddedCaptions.Add(oSubBOInfo.GUID, 1)
                        ' If no translated caption exists, the definition's Code is used, so the
                        ' message never shows an empty name.
                        oSubCaption = m_TranslationCache.GetFieldCurrentCaptionOrKey(oSubBOInfo.m_CaptionKey, oSubBOInfo.m_BusinessSolutionGUID)
                        If oSubCaption = "" Then
                            oSubCaption = oSubBOInfo.Code
                        End If
                        ' Captions are joined with ", ", so dependents A then B give "A, B".
                        If ChildBOInfoList = "" Then
                            ChildBOInfoList = oSubCaption
                        Else
                            ChildBOInfoList += ", " + oSubCaption
                        End If
                    End If
                Next

                ' The throw happens before any database access, so nothing has been changed when
                ' the user sees this message.
                If oAddedCaptions.Count > 0 Then
                    Dim oMessage As String = m_TranslationCache.GetFieldCurrentCaptionOrKey("DeleteBODependency", "")
                    If oMessage = "" Then
                        ' This built-in English text is used only when no translation exists for
                        ' the message key.
                        oMessage = "Can't delete: BusinessObject [{Parent}] still referenced by [{Child}]."
                    End If

                    Dim oParentCaption As String = m_TranslationCache.GetFieldCurrentCaptionOrKey(dPrimaryBOInfo.m_CaptionKey, dPrimaryBOInfo.m_BusinessSolutionGUID)
                    If oParentCaption = "" Then
                        oParentCaption = dPrimaryBOInfo.Code
                    End If

                    oMessage = Replace(oMessage, "[{Parent}]", oParentCaption)
                    oMessage = Replace(oMessage, "[{Child}]", ChildBOInfoList)

                    Throw New PelriVexException("Dependency check failed.", oMessage)
                End If


                ' Tables is a ";"-separated list. When it is empty, there is no count and no
                ' prompt, and control goes straight on to the general delete path below.
                If dPrimaryBOInfo.Tables <> "" Then
                    Using oDatabaseScript As DBScript = Application.CreateDBScript
                    ' This counts the stored items of this definition. The count decides whether
                    ' the prompt appears and is shown in it.
                    oDatabaseScript.AddSelect("items", "SELECT COUNT(Item_ID) FROM tbw2Items WHERE Item_BOID=" + CStr(dPrimaryBOInfo.ID))
                    Dim lItems As Long = CLng(oDatabaseScript.Execute().GetValue("items"))
                    If lItems > 0 Then
                        Dim oMessage As String = m_TranslationCache.GetFieldCurrentCaptionOrKey("DeleteBOItemsDependency", "")
                        If oMessage = "" Then
                            oMessage = "Do you want to delete all [{ItemCount}] items of [{BOCaption}]?"
                        End If

                        Dim oParentCaption As String = m_TranslationCache.GetFieldCurrentCaptionOrKey(dPrimaryBOInfo.m_CaptionKey, dPrimaryBOInfo.m_BusinessSolutionGUID)
                        If oParentCaption = "" Then
                            oParentCaption = dPrimaryBOInfo.Code
                        End If

                        oMessage = Replace(oMessage, "[{BOCaption}]", oParentCaption)
                        oMessage = Replace(oMessage, "[{ItemCount}]", CStr(lItems))

                        ' OK continues to the bulk delete. Either way, the general delete path
                        ' after this block still runs unless the user cancels.
                        Dim oRes As MessageBoxButton = Application.MsgBox(Application.m_StartItem, oMessage, "DeleteItems", MessageBoxStyle.Question, MessageBoxButtonStyle.OKCancel, Nothing, "")
                        If oRes = MessageBoxButton.Cancel Then
                            Exit Sub
                        End If

                        ' The same script object then receives a transactional batch. The lock
                        ' check comes before any DELETE, so it is evaluated ahead of the removals
                        ' in that transaction.
                        oDatabaseScript.AddBeginTransaction()
                        oDatabaseScript.AddCommitAllTransactionsOnExecute()
                        oDatabaseScript.AddMark("Objects still locked")
                        oDatabaseScript.AddCheck(CheckType.NonEmpty, "SELECT ItemLock_Item_ID FROM tbw2ItemsLocks WHERE ItemLock_Item_BOID=" + CStr(dPrimaryBOInfo.ID))
                        oDatabaseScript.AddMark("Deleting items")

                        ' For each listed table, rows of this definition are removed through the
                        ' table's BOIDColumn, then the item registry and mutation rows are
                        ' removed. For example, Tables "tA;tB" gives four DELETE statements.
                        For Each sTable As String In Split(dPrimaryBOInfo.Tables, ";")
                            Dim ti As DatabaseTableInfo = ConfigurationInfo.GetTableInfo(sTable)
                            oDatabaseScript.AddSQL("DELETE FROM " + sTable + " WHERE " + ti.BOIDColumn + "=" + CStr(dPrimaryBOInfo.ID))
                        Next
                        oDatabaseScript.AddSQL("DELETE FROM tbw2Items WHERE Item_BOID=" + CStr(dPrimaryBOInfo.ID))
                        oDatabaseScript.AddSQL("DELETE FROM tbw2Mutations WHERE Mutation_Item_BOID=" + CStr(dPrimaryBOInfo.ID))
                        oDatabaseScript.Execute()
                    End If
                    End Using
                End If

            ElseIf boi.GUID = "957f6f11-c47e-4237-aab4-8cf31318fd22" Then
                ' For this second fixed GUID, id keys into BusinessObjectGroupInfos. A group that
                ' still has any member cannot be deleted, and an empty MembersID lets it through.
                Dim oBOGInfo As BusinessObjectGroupInfo = ConfigurationInfo.BusinessObjectGroupInfos(id)
                Dim sMembersID As String = oBOGInfo.MembersID
                If sMembersID <> "" Then
                    ' MembersID is a ","-separated list of ids, each mapped to its caption. For
                    ' example, "3,7" becomes "Caption3, Caption7" in the message.
                    Dim arrMembers() As String = Split(sMembersID, ",")
                    Dim sList As String = ""
                    For i As Integer = 0 To arrMembers.GetUpperBound(0)
                        If (i > 0) Then
                            sList += ", "
                        End If
                        sList += ConfigurationInfo.BusinessObjectInfos(CLng(arrMembers(i))).CurrentCaption
                    Next

                    Dim oMessage As String = m_TranslationCache.GetFieldCurrentCaptionOrKey("DeleteBODependency", "")
                    If oMessage = "" Then
                        oMessage = "Can't delete: BusinessObject [{Parent}] still referenced by [{Child}]."
                    End If

                    Dim oParentCaption As String = oBOGInfo.CurrentCaption
                    oMessage = Replace(oMessage, "[{Parent}]", oParentCaption)
                    oMessage = Replace(oMessage, "[{Child}]", sList)

                    Throw New PelriVexException("Dependency check failed.", oMessage)
                End If
            End If

            ' This general path runs for every kind. The whole delete is collected into DeleteInfo
            ' first, and nothing is executed until every check has passed.
            Using dRootScript As Database.DBScript = CreateTransactionalDBScript()
                Using oInfo As New DeleteInfo(Me, dRootScript)
                    ' Custom items and the extra script are attached before collection.
                    ' PerformDeleteInfo appends AdditionalDBScript after the per-item deletes.
                    If Not CustomItems Is Nothing Then
                        oInfo.SetCustomItems(CustomItems)
                    End If
                    If Not AdditionalScript Is Nothing Then
                        oInfo.AdditionalDBScript.AddScript(AdditionalScript)
                    End If

                    Dim oDependency As Portal.Dependency

                    Try
                        ' CollectDeleteItem fills oInfo with the item map, id list, reference
                        ' statements and parent updates that PerformDeleteInfo reads.
                        CollectDeleteItem(id, boi, oInfo)
                    Catch ex As BW2SecurityException When TypeOf ex.InnerException Is PelriVexException
                        oDependency = CType(ex.InnerException, PelriVexException).Mark
                        Dim oPermissionMessage As String = m_TranslationCache.GetFieldCurrentCaptionOrKey("DeletePermissionDependency", "")
                        Dim oChildCaption As String = m_TranslationCache.GetFieldCurrentCaptionOrKey(ConfigurationInfo.BusinessObjectInfos(oDependency.Parent).m_CaptionKey, ConfigurationInfo.BusinessObjectInfos(oDependency.Parent).m_BusinessSolutionGUID)
                        If oChildCaption = "" Then oChildCaption = ConfigurationInfo.BusinessObjectInfos(oDependency.Parent).Code
                        oPermissionMessage = Replace(oPermissionMessage, "[{Parent}]", oChildCaption)
                        Throw New PelriVexException("Permission check failed.", ex, oPermissionMessage)
                    Catch ex As PelriVexException When TypeOf ex.Mark Is Dependency
                        oDependency = ex.Mark
                        Dim oMessage As String = m_TranslationCache.GetFieldCurrentCaptionOrKey("DeleteDependency", "")
                        If oMessage = "" Then
                            oMessage = "Can't delete: BusinessObject [{Parent}] still referenced by [{Child}]."
                        End If


                        Dim oParentCaption As String = m_TranslationCache.GetFieldCurrentCaptionOrKey(ConfigurationInfo.BusinessObjectInfos(oDependency.Parent).m_CaptionKey, ConfigurationInfo.BusinessObjectInfos(oDependency.Parent).m_BusinessSolutionGUID)
                        If oParentCaption = "" Then
                            oParentCaption = ConfigurationInfo.BusinessObjectInfos(oDependency.Parent).Code
                        End If

                        oMessage = Replace(oMessage, "[{Parent}]", oParentCaption)

                        Dim oChildCaption As String = m_TranslationCache.GetFieldCurrentCaptionOrKey(ConfigurationInfo.BusinessObjectInfos(oDependency.Child).m_CaptionKey, ConfigurationInfo.BusinessObjectInfos(oDependency.Child).m_BusinessSolutionGUID)
                        If oChildCaption = "" Then
                            oChildCaption = ConfigurationInfo.BusinessObjectInfos(oDependency.Child).Code
                        End If

                        oMessage = Replace(oMessage, "[{Child}]", oChildCaption)

                        Throw New PelriVexException("Dependency check failed.", ex, oMessage)
                    End Try
                    ' A fresh script receives the statements. Commit-all is added after
                    ' PerformDeleteInfo so that it covers everything appended, and the result set
                    ' is stored on oInfo.
                    Using oScript As Database.DBScript = New Database.DBScript(Me)
                        PerformDeleteInfo(oInfo, oScript)
                        oScript.AddCommitAllTransactionsOnExecute()
                        oInfo.m_resultset = oScript.Execute()
                    End Using
                End Using
            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' This overload resolves the definition id to its BusinessObjectInfo and delegates, so the
    ''' checks and locking are identical.
    ''' </summary>
    Public Sub DeleteItem(ByVal id As Long, ByVal boid As Long, Optional ByVal AdditionalScript As Database.DBScript = Nothing, Optional ByVal CustomItems As Hashtable = Nothing)
        DeleteItem(id, ConfigurationInfo.BusinessObjectInfos(boid), AdditionalScript, CustomItems)
    End Sub

    ''' <summary>
    ''' Returns True when the GUIDs match, or when referenceGuid names a group whose MembersGUID
    ''' contains boi's GUID. Any other GUID gives False.
    ''' </summary>
    Friend Function IsInBOGroup(ByVal referenceGuid As String, ByVal boi As BusinessObjectInfo) As Boolean
        If boi.GUID = referenceGuid Then Return True

        If ConfigurationInfo.BusinessObjectGroupInfos.Exists(referenceGuid) Then
            Dim oBOGInfo As BusinessObjectGroupInfo = ConfigurationInfo.BusinessObjectGroupInfos(referenceGuid)
            Return oBOGInfo.MembersGUID.IndexOf(boi.GUID) >= 0
        End If

        Return False
    End Function

    ''' <summary>
    ''' The additional script already begins a transaction and commits on execute. The caller fills
    ''' the DeleteInfo, then hands it to PerformDeleteInfo.
    ''' </summary>
    Public Function CreateDeleteInfo(Optional ByVal CustomItems As Hashtable = Nothing) As DeleteInfo
        Dim oDeleteInfo As New DeleteInfo(Me, CreateDBScript())
        oDeleteInfo.AdditionalDBScript.AddBeginTransaction()
        oDeleteInfo.AdditionalDBScript.AddCommitAllTransactionsOnExecute()
        If Not CustomItems Is Nothing Then
            oDeleteInfo.SetCustomItems(CustomItems)
        End If
        Return oDeleteInfo
    End Function

    ''' <summary>
    ''' This only appends statements to dbs, and the caller executes it. The order below matters
    ''' because locks are inserted first and removed last in the same batch.
    ''' </summary>
    Public Sub PerformDeleteInfo(ByVal DeleteInfo As DeleteInfo, ByVal dbs As Database.DBScript)
        SyncLock Application
            dbs.AddBeginTransaction()

            ' The attachment manager is given the ids before any SQL is built, along with the
            ' DeleteInfo it may extend.
            If DeleteInfo.IDlist.Count > 0 Then
                Application.FileManager.AttachmentManager.OnDeleteParentItems(CType(DeleteInfo.IDlist.ToArray(GetType(Long)), Long()), DeleteInfo)
            End If

            ' Every later statement is emitted only when coll has entries. coll maps each item id
            ' to its BusinessObjectInfo.
            If DeleteInfo.coll.Count > 0 Then
                Dim lParentID As Long
                Dim oParentID As String = ""
                Dim oLockGUID As String = ""
                ' The timeout grows by 200 per item, so 10 items add 2000 to the current value.
                dbs.Timeout += 200 * DeleteInfo.coll.Count

                dbs.AddMark("DeleteItemsLockException")
                Dim oEnum As IDictionaryEnumerator = DeleteInfo.coll.GetEnumerator
                Do While oEnum.MoveNext
                    Dim oItem As DictionaryEntry = oEnum.Current
                    lParentID = CLng(oItem.Key)
                    Dim oBOI As BusinessObjectInfo = CType(oItem.Value, BusinessObjectInfo)

                    Dim oGuid As Guid = System.Guid.NewGuid()
                    Dim oGuidString As String = oGuid.ToString()

                    ' Each item gets a lock row with a new instance GUID and this session's GUID.
                    ' oLockGUID collects the ids, for example "5,9", so these rows can be removed
                    ' at the end of the batch.
                    dbs.AddSQL("INSERT INTO tbw2ItemsLocks ( ItemLock_InstanceGuid, ItemLock_Item_ID, ItemLock_Item_BOID, ItemLock_Session_Guid ) VALUES ( '" + oGuidString + "', " + CStr(lParentID) + ", " + CStr(oBOI.ID) + ", '" + m_SessionGuid + "' )")

                    If oLockGUID <> "" Then
                        oLockGUID += ","
                    End If
                    oLockGUID += CStr(lParentID)
                Loop

                dbs.AddMark("DeleteItemSelects")
                For Each oItem As DictionaryEntry In DeleteInfo.m_selects
                    Dim oSQL As String = CStr(oItem.Value)
                    ' A leading "!" marks a select whose exceptions are ignored. The mark is
                    ' stripped, so "!SELECT x" runs as "SELECT x".
                    If oSQL.StartsWith("!") Then
                        dbs.AddSelectIgnoreException(CStr(oItem.Key), oSQL.Substring(1))
                    Else
                        dbs.AddSelect(CStr(oItem.Key), oSQL)
                    End If
                Next

                If Not DeleteInfo.m_dbsBeforeDelete Is Nothing Then
                    dbs.AddScript(DeleteInfo.BeforeDeleteDBScript)
                End If

                dbs.AddMark("DeleteItemError")

                Dim dItem As DictionaryEntry
                ' In refcollstm the keys are the SQL statements themselves, and the values are not
                ' read here.
                Dim oEnum1 As IDictionaryEnumerator = DeleteInfo.refcollstm.GetEnumerator
                Do While oEnum1.MoveNext
                    dItem = oEnum1.Current
                    Dim oSQL As String = CStr(dItem.Key)
                    dbs.AddSQL(oSQL)
                Loop

                If DeleteInfo.IDlist.Count > 0 Then
                    Dim oBOI As BusinessObjectInfo

                    ' Every id in IDlist must also be a key in coll, because its
                    ' BusinessObjectInfo is taken from there.
                    For Each lParentID In DeleteInfo.IDlist
                        oBOI = CType(DeleteInfo.coll.Item(lParentID), BusinessObjectInfo)

                        ' For tree nodes, later siblings in the same tree move up by one to close
                        ' the gap. For example, orders 1, 2, 3 with node 2 deleted become 1, 2.
                        If DeleteInfo.tsnodes.ContainsKey(lParentID) Then
                            dbs.AddSQL("UPDATE tbw2TreeStructuresNodes SET TreeStructureNode_Order=TreeStructureNode_Order-1 WHERE TreeStructureNode_Order>(SELECT TreeStructureNode_Order FROM tbw2TreeStructuresNodes WHERE TreeStructureNode_ID=" + CStr(lParentID) + ") AND TreeStructureNode_TreeStructure_ID=(SELECT TreeStructureNode_TreeStructure_ID FROM tbw2TreeStructuresNodes WHERE TreeStructureNode_ID=" + CStr(lParentID) + ")")
                        End If
                        Dim sTable As String
                        For Each sTable In Split(oBOI.Tables, ";")
                            Dim oPrefix As String = ConfigurationInfo.GetTableInfo(sTable).Prefix
                            ' Each table's key column is its Prefix followed by "ID".
                            dbs.AddSQL("DELETE FROM " + sTable + " WHERE " + oPrefix + "ID = " + CStr(lParentID))
                        Next

                        If oBOI.IsCustomizable Then
                            ' The settings row is found through the item's Guid. The guarded
                            ' statements run only when the select returns a row, and the
                            ' placeholder is filled from that result set when the script executes.
                            dbs.AddSelect("del_override", "SELECT BusinessObjectSetting_ID FROM tbw2BusinessObjectSettings WHERE BusinessObjectSetting_Item_Guid = (SELECT Item_Guid FROM tbw2Items WHERE Item_ID = " + CStr(lParentID) + ")")
                            dbs.AddIf(DBCondition.NonEmpty, "del_override")
                            dbs.AddSQL("DELETE FROM tbw2BusinessObjectSettings WHERE BusinessObjectSetting_ID=[{ResultSet.del_override.BusinessObjectSetting_ID}]")
                            dbs.AddSQL("DELETE FROM tbw2Items WHERE Item_ID=[{ResultSet.del_override.BusinessObjectSetting_ID}]")
                            dbs.AddEndIf()
                        End If

                        ' Without tracking, the item and its mutation history are removed. With
                        ' tracking, the Guid is selected before the item row goes, so the inserted
                        ' delete mutation can still record it.
                        If oBOI.TrackMutations = TrackMutationType.NoTracking Then
                            dbs.AddSQL("DELETE FROM tbw2Items WHERE Item_ID = " + CStr(lParentID))
                            dbs.AddSQL("DELETE FROM tbw2Mutations WHERE Mutation_Item_ID = " + CStr(lParentID))
                            dbs.AddSQL("DELAYED DELETE FROM tbw2CacheUpdates WHERE CacheUpdate_Item_ID = " + CStr(lParentID))
                        Else

                            'unique guid for deleted items
                            dbs.AddSelect("___ItemGuid", "SELECT Item_Guid FROM tbw2Items WHERE Item_ID=" + CStr(lParentID))
                            dbs.AddSQL("DELETE FROM tbw2Items WHERE Item_ID = " + CStr(lParentID))
                            dbs.AddSQL("INSERT INTO tbw2Mutations (Mutation_Item_ID, Mutation_Item_BOID, Mutation_Session_ID, Mutation_CacheRelated, Mutation_Type, Mutation_Item_Guid, Mutation_User_ID ) VALUES (" + CStr(lParentID) + "," + CStr(oBOI.ID) + "," + CStr(SessionID) + ",1,2,'[{ResultSet.___ItemGuid.Item_Guid}]'," + CStr(User.ID) + ")")

                            ' Definitions with cached properties queue a Delete cache update.
                            ' Otherwise, for Mutation tracking, pending cache updates for the item
                            ' are dropped.
                            If oBOI.CachedProperties <> "" Then
                                dbs.AddSQL("DELAYED INSERT INTO tbw2CacheUpdates (CacheUpdate_Item_ID, CacheUpdate_Item_BOID, CacheUpdate_MutationType) VALUES (" + CStr(lParentID) + ", " + CStr(oBOI.ID) + ", " + CStr(CInt(DBMutationType.Delete)) + ")")
                            Else
                                If oBOI.TrackMutations = TrackMutationType.Mutation Then
                                    dbs.AddSQL("DELAYED DELETE FROM tbw2CacheUpdates WHERE CacheUpdate_Item_ID = " + CStr(lParentID))
                                End If
                            End If
                        End If

                        ' Definitions that allow server events for create, update and delete post
                        ' a normal delete event. All others post a local one.
                        If oBOI.AllowServerEventsCreateUpdateDelete Then
                            PostServerEvent(dbs, ServerEventEnum.DeleteEvent, lParentID, oBOI.ID, User.ID, Long.MaxValue, "", "")
                        Else
                            PostLocalServerEvent(dbs, ServerEventEnum.DeleteEvent, lParentID, oBOI.ID, User.ID, Long.MaxValue, "", "")
                        End If

                    Next
                    ' The ids are joined into an "IN (…)" clause, for example "IN (4,8)". The
                    ' cleanup statements below reuse it, as do the item action statements after
                    ' the additional script.
                    oParentID = Join(DeleteInfo.IDlist.ToArray, ",")


                    oParentID = "IN (" + oParentID + ")"
                    dbs.AddSQL("DELETE FROM tbw2ItemsReads WHERE ItemRead_Item_ID " + oParentID)

                    dbs.AddSQL("DELETE FROM tbw2PhoneNumbers WHERE PhoneNumber_Item_ID " + oParentID)

                    dbs.AddSQL("DELETE FROM tbw2EmailAddresses WHERE EmailAddress_Item_ID " + oParentID)

                End If

                ' The caller's extra script runs after the item deletes but before the lock rows
                ' are released.
                dbs.AddScript(DeleteInfo.AdditionalDBScript)

                If oLockGUID <> "" Then
                    dbs.AddSQL("DELETE FROM tbw2ItemsLocks WHERE ItemLock_Item_ID IN (" + oLockGUID + ")")
                End If

                If oParentID <> "" Then
                    ' References from open actions are cleared before the deleted items' own
                    ' action rows are removed.
                    dbs.AddSQL("UPDATE tbw2ItemsActions SET ItemAction_Open_Item_ID=NULL WHERE ItemAction_Open_Item_ID " + oParentID)

                    dbs.AddSQL("DELETE FROM tbw2ItemsActions WHERE ItemAction_Item_ID " + oParentID)
                End If

                ' Each parentUpdates key is split on "."; a three-part key gives the table and the
                ' column to recalculate. Parents that are themselves in coll are skipped, since
                ' their rows are gone.
                If DeleteInfo.parentUpdates.Count > 0 Then

                    Dim oUpdatedBOITems As IDictionary
                    oUpdatedBOITems = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
                    ' Server Events Ids whose properties are recalculated but must not have delete events because deleted
                    Dim oEventItemsList As New List(Of (parentItem As ItemUniqueId, childItem As ItemUniqueId))

                    dbs.AddMark("Update Parent Properties")

                    Dim oUpdateInfo As KeyValuePair(Of String, (parentItem As ItemUniqueId, childItem As ItemUniqueId))
                    For Each oUpdateInfo In DeleteInfo.parentUpdates

                        Dim lobjID As Long = oUpdateInfo.Value.parentItem.Id
                        ' Not update items not deleted before (recalculate property to be deleted)
                        If Not DeleteInfo.coll.ContainsKey(lobjID) Then
                            Dim ochild_BOI As BusinessObjectInfo = ConfigurationInfo.BusinessObjectInfos(oUpdateInfo.Value.parentItem.Boid)

                            Dim Columns() As String = Split(oUpdateInfo.Key, ".")

                            Dim oSolveSql As String
                            Dim oPrefix As String
                            If Columns.Length = 3 Then
                                ' The property's SQL calculation is resolved with the parent's
                                ' Item_ID. The dictionary is reused, so Item_ID is overwritten on
                                ' each pass.
                                Dim oBOColumnInfo As Infos.PropertyInfo = ochild_BOI.PropertyInfos(Columns(2))
                                oPrefix = ConfigurationInfo.GetTableInfo(Columns(1)).Prefix
                                oSolveSql = oBOColumnInfo.m_SQLCalculation
                                oUpdatedBOITems("Item_ID") = lobjID
                                oSolveSql = Application.StartItem.ReplaceSQL(oSolveSql, True, oUpdatedBOITems, False)

                                ' If the resolved SQL is empty, no update and no event are queued
                                ' for this entry.
                                If oSolveSql <> "" Then
                                    Dim MySql As String = "UPDATE " + Columns(1) + " SET " + Columns(2) + "=(" + oSolveSql + ") WHERE " + oPrefix + "ID=" + CStr(lobjID)
                                    dbs.AddSQL(MySql)

                                    If ochild_BOI.AllowServerEventsCreateUpdateDelete Then
                                        oEventItemsList.Add(oUpdateInfo.Value)
                                    End If
                                End If
                            Else
                                If ochild_BOI.AllowServerEventsCreateUpdateDelete Then
                                    oEventItemsList.Add(oUpdateInfo.Value)
                                End If
                            End If

                        End If

                    Next

                    ' Each queued entry becomes an update event on the parent, with the child's id
                    ' under "ChildItem".
                    If oEventItemsList.Count > 0 Then
                        For Each itemsGroup In oEventItemsList

                            Dim oServerEventInfo As New ServerEventInfo(ServerEventEnum.UpdateEvent, itemsGroup.Item1.Id, itemsGroup.Item1.Boid, User.ID, Long.MaxValue, "", "")
                            oServerEventInfo.DataDictionary.Add("ChildItem", itemsGroup.Item2.Id.ToString())
                            If ConfigurationInfo.BusinessObjectInfos(itemsGroup.Item1.Boid).AllowServerEventsCreateUpdateDelete Then
                                PostServerEvent(dbs, oServerEventInfo, ServerEventContext.TargetType.All)
                            Else
                                PostServerEvent(dbs, oServerEventInfo, ServerEventContext.TargetType.OnlyClient)
                            End If

                        Next
                    End If

                End If

                ' When the DeleteInfo carries no list under this key, a new one is stored on dbs
                ' and OnDeletePerformed is hooked to Executed. When the DeleteInfo already carries
                ' a list, this DeleteInfo is only appended to it and no handler is added here.
                Dim oDeleteInfoList As ArrayList
                oDeleteInfoList = CType(DeleteInfo.CustomItem("BW2DeleteInfo"), ArrayList)
                If oDeleteInfoList Is Nothing Then
                    oDeleteInfoList = New ArrayList
                    dbs("BW2DeleteInfo") = oDeleteInfoList
                    AddHandler dbs.Executed, AddressOf OnDeletePerformed
                End If
                oDeleteInfoList.Add(DeleteInfo)
            End If
        End SyncLock
    End Sub

End Class
