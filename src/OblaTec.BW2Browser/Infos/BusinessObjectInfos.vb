' Keeps a stream-backed, disk-cached collection of business object descriptions, and two derived
' tables that the base class's add, insert and remove hooks keep in step: group membership by
' group key, and lazily built lists of which descriptions reference which.
' BusinessObjectGroupMemberCache mirrors group-member records from the portal cache into lists of
' member IDs per group item ID. It turns a group GUID into a comma-separated list of member IDs or
' GUIDs by merging those lists with the collection's m_GroupMembers table, recursing through
' nested groups. The collection's group queries pass m_GroupMembers to the portal's instance of
' that cache.
Imports System.Collections.Generic
Imports System.IO
Imports OblaTec.BW2Browser.Configuration
Imports OblaTec.BW2Browser.Infos
Imports GlobalKernelNS
Imports System.Text

Namespace Infos

    Public Class BusinessObjectInfos
        Inherits StreamBasedInfos
        ''' <summary>
        ''' Group key (each entry of an info's m_Groups) to a Hashtable of GUID to
        ''' BusinessObjectInfo; a key is dropped once its last member leaves.
        ''' </summary>
        Friend m_GroupMembers As New Hashtable()
        ''' <summary>
        ''' GUID to an ArrayList of infos that point at it through a browse GUID; filled on demand
        ''' by GetDependencies and wholly cleared on any group membership change.
        ''' </summary>
        Private m_dependencies As New Hashtable()
        ''' <summary>
        ''' Infos that came back from an insert with m_CachedPropertiesChanged set, keyed by GUID;
        ''' the flag is moved here and reset on the info.
        ''' </summary>
        Friend m_CachedPropsChangedItems As New Hashtable
        Friend m_UpdateItemCache As New Hashtable

        Friend Sub New(ByVal Portal As Portal)
            MyBase.New(Portal)
        End Sub

        Protected Overrides Sub OnDispose()
            m_CachedPropsChangedItems.Clear()
            m_CachedPropsChangedItems = Nothing

            m_dependencies.Clear()
            m_dependencies = Nothing
            m_GroupMembers.Clear()
            m_GroupMembers = Nothing
        End Sub

        Protected Overrides ReadOnly Property CacheVersionRequired() As Long 'override if you change the internals of the infos class
            Get
                Return CacheVersion
            End Get
        End Property

        Private Shared CacheVersion As Long = 17

        ''' <summary>
        ''' Only narrows the base lookup; a Nothing from the base stays Nothing, because DirectCast
        ''' passes Nothing through.
        ''' </summary>
        Default Public Overloads ReadOnly Property Item(ByVal ID As Long) As BusinessObjectInfo
            <System.Diagnostics.DebuggerStepThrough()> _
            Get
                Return DirectCast(MyBase.Item(ID), BusinessObjectInfo)
            End Get
        End Property


        Default Public Overloads ReadOnly Property Item(ByVal GUID As String) As BusinessObjectInfo
            <System.Diagnostics.DebuggerStepThrough()> _
            Get
                Return DirectCast(MyBase.Item(GUID), BusinessObjectInfo)
            End Get
        End Property

        Public Overloads Function GetItem(ByVal Index As Integer) As BusinessObjectInfo
            Return DirectCast(MyBase.GetItem(Index), BusinessObjectInfo)
        End Function


        ''' <summary>
        ''' Plain concatenation, so Path must already end with a directory separator for the file to
        ''' land inside it.
        ''' </summary>
        Protected Overrides ReadOnly Property Filename() As String
            Get

                Return Path & "Cache\Objects"
            End Get
        End Property


        ''' <summary>
        ''' Factory the base class calls so that every stored item is a BusinessObjectInfo, which
        ''' the DirectCasts in this class rely on.
        ''' </summary>
        Protected Overrides Function CreateItem(ByVal ID As Long, ByVal GUID As String, ByVal Version As Long) As StreamBasedInfo
            Return New BusinessObjectInfo(Me, ID, GUID, Version)
        End Function

        ''' <summary>
        ''' True when the reference is the object itself, or a configured group whose MembersGUID
        ''' string contains the object's GUID; IndexOf is a substring test on the comma-separated
        ''' string, not a search for a whole list element.
        ''' </summary>
        Private Function IsInBOGroup(ByVal referenceGuid As String, ByVal boi As BusinessObjectInfo) As Boolean
            If referenceGuid = "" Then Return False
            If boi.GUID = referenceGuid Then Return True

            If Not Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(referenceGuid) Then Return False
            Return Portal.ConfigurationInfo.BusinessObjectGroupInfos(referenceGuid).MembersGUID.IndexOf(boi.GUID) >= 0 'member of the group

        End Function

        ''' <summary>
        ''' Two passes. The first collects every info that has at least one property whose browse
        ''' GUID reaches boi, directly or through a group, and this list is returned. The second
        ''' walks boi's own browse targets (one object, or every member of a group) and appends boi
        ''' to any target list already cached, so earlier results stay current.
        ''' </summary>
        Private Function ExtractDependencies(ByVal boi As BusinessObjectInfo) As ArrayList
            Dim b As BusinessObjectInfo
            Dim i As Integer
            Dim pis As PropertyInfos
            Dim pi As PropertyInfo
            Dim L As New ArrayList
            Dim dator As IEnumerator = GetEnumerator()

            Do While dator.MoveNext()
                ' A Nothing entry ends the whole scan, not just that step.
                If dator.Current Is Nothing Then Exit Do
                b = DirectCast(dator.Current, BusinessObjectInfo)
                pis = b.PropertyInfos
                For i = 0 To pis.Count - 1
                    pi = pis(i)
                    If IsInBOGroup(pi.m_BrowseGUID, boi) Then
                        ' One matching property is enough, so each referencing info is listed
                        ' once.
                        L.Add(b) : Exit For
                    End If
                Next
            Loop
            pis = boi.PropertyInfos
            For i = 0 To pis.Count - 1
                pi = pis(i)
                If pi.m_BrowseGUID = "" Then Continue For
                ' Starts empty, so a browse GUID that is neither a known object nor a known group
                ' adds nothing.
                Dim arrbogs() As String = New String() {}
                If Portal.ConfigurationInfo.BusinessObjectInfos.Exists(pi.m_BrowseGUID) Then
                    arrbogs = New String() {pi.m_BrowseGUID}
                ElseIf Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(pi.m_BrowseGUID) Then
                    ' Group members are held as one comma-separated GUID string.
                    arrbogs = Split(Portal.ConfigurationInfo.BusinessObjectGroupInfos(pi.m_BrowseGUID).MembersGUID, ",")
                End If

                For Each bo As String In arrbogs
                    If m_dependencies.ContainsKey(bo) Then
                        Dim depler As ArrayList = DirectCast(m_dependencies(bo), ArrayList)
                        If Not depler.Contains(boi) Then depler.Add(boi)
                    End If

                Next
            Next
            Return L
        End Function

        ''' <summary>
        ''' Takes boi out of every cached list, then drops the list kept for boi's own GUID.
        ''' </summary>
        Private Sub RemoveDependency(ByVal boi As BusinessObjectInfo)

            For Each de As DictionaryEntry In m_dependencies
                Dim L As ArrayList = DirectCast(de.Value, ArrayList)
                L.Remove(boi)
            Next
            m_dependencies.Remove(boi.GUID)
        End Sub

        ''' <summary>
        ''' Lazy: the first request for a GUID runs ExtractDependencies through the GUID indexer and
        ''' caches the result until a membership change clears the table.
        ''' </summary>
        Friend Function GetDependencies(ByVal boguid As String) As ArrayList
            If m_dependencies.ContainsKey(boguid) = False Then
                Dim o As Object = ExtractDependencies(Me(boguid))
                m_dependencies.Add(boguid, CType(o, ArrayList))

            End If

            Return DirectCast(m_dependencies(boguid), ArrayList)
        End Function

        ''' <summary>
        ''' Membership changes can alter who reaches whom through groups, so all cached dependency
        ''' lists are discarded first. An empty m_Groups has upper bound -1 and skips the loop.
        ''' </summary>
        Private Sub AddToGroups(ByVal BInfo As BusinessObjectInfo)

            m_dependencies.Clear()
            For i As Integer = 0 To BInfo.m_Groups.GetUpperBound(0)
                If m_GroupMembers.ContainsKey(BInfo.m_Groups(i)) = False Then
                    Dim HT As New Hashtable
                    HT.Add(BInfo.GUID, BInfo)

                    m_GroupMembers.Add(BInfo.m_Groups(i), HT)
                Else
                    Dim HT As Hashtable = DirectCast(m_GroupMembers(BInfo.m_Groups(i)), Hashtable)
                    If HT.ContainsKey(BInfo.GUID) = False Then
                        HT.Add(BInfo.GUID, BInfo)
                    Else
                        ' Replaces the stored instance so the table holds the newest object for
                        ' that GUID.
                        HT(BInfo.GUID) = BInfo 'reset
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Mirror of AddToGroups; also clears the dependency cache.
        ''' </summary>
        Private Sub RemoveFromGroups(ByVal BInfo As BusinessObjectInfo)
            m_dependencies.Clear()
            For i As Integer = 0 To BInfo.m_Groups.GetUpperBound(0)
                If m_GroupMembers.ContainsKey(BInfo.m_Groups(i)) Then
                    Dim HT As Hashtable = DirectCast(m_GroupMembers(BInfo.m_Groups(i)), Hashtable)
                    If HT.ContainsKey(BInfo.GUID) Then
                        HT.Remove(BInfo.GUID)
                        If HT.Count = 0 Then
                            m_GroupMembers.Remove(BInfo.m_Groups(i))
                        End If
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Direct members only: nested groups are listed by GUID without being expanded.
        ''' </summary>
        Friend Function GetAdditionalGroupMembersGUID(ByVal CGGUID As String) As String
            Return Portal.BusinessObjectGroupMemberCache.GetAdditionalBusinessObjectGroupMembersGUIDs(m_GroupMembers, CGGUID)

        End Function

        Friend Function GetGroupMembersGUID(ByVal CGGUID As String) As String
            Return Portal.BusinessObjectGroupMemberCache.GetBusinessObjectGroupMembersGUIDs(m_GroupMembers, CGGUID)
        End Function

        Friend Function GetGroupMembersID(ByVal CGGUID As String) As String
            Return Portal.BusinessObjectGroupMemberCache.GetBusinessObjectGroupMembersIDs(m_GroupMembers, CGGUID)
        End Function

        ''' <summary>
        ''' A fresh add starts with the changed flag reset, so only later inserts can queue it in
        ''' m_CachedPropsChangedItems.
        ''' </summary>
        Protected Overrides Sub OnAdd(ByVal SBI As StreamBasedInfo)
            Dim BInfo As BusinessObjectInfo = DirectCast(SBI, BusinessObjectInfo)
            AddToGroups(BInfo)
            BInfo.m_CachedPropertiesChanged = False
        End Sub

        ''' <summary>
        ''' Runs before the item's content is replaced, so membership is removed under the old
        ''' groups and AfterInsert adds it back under the new ones.
        ''' </summary>
        Protected Overrides Sub BeforeInsert(ByVal SBI As StreamBasedInfo)
            Dim BInfo As BusinessObjectInfo = DirectCast(SBI, BusinessObjectInfo)
            RemoveFromGroups(BInfo)
            Portal.ConfigurationInfo.OnBORemoving(BInfo)
        End Sub

        Protected Overrides Sub AfterInsert(ByVal SBI As StreamBasedInfo)
            Dim BInfo As BusinessObjectInfo = DirectCast(SBI, BusinessObjectInfo)
            AddToGroups(BInfo)
            If BInfo.m_CachedPropertiesChanged Then
                ' Hashtable.Add needs the GUID to be absent, so an info can be queued here once
                ' until Remove takes it out.
                m_CachedPropsChangedItems.Add(BInfo.GUID, BInfo)
                BInfo.m_CachedPropertiesChanged = False
            End If
        End Sub

        ''' <summary>
        ''' Group tables and configuration are updated before the base removal; the cached tables
        ''' are then cleared and the info's own OnRemove runs last.
        ''' </summary>
        Protected Friend Overrides Sub Remove(ByVal SBI As StreamBasedInfo)
            Dim BInfo As BusinessObjectInfo = DirectCast(SBI, BusinessObjectInfo)
            RemoveFromGroups(BInfo)
            Portal.ConfigurationInfo.OnBORemoving(BInfo)
            MyBase.Remove(BInfo)
            m_CachedPropsChangedItems.Remove(BInfo.GUID)

            RemoveDependency(BInfo)
            BInfo.OnRemove()
        End Sub
    End Class


    Public Class BusinessObjectGroupMemberCache
        Inherits CacheBasedOptimizer

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Group item ID to an ArrayList of member item IDs (Long), built from member records.
        ''' </summary>
        Private m_BOGMembers As New Hashtable

        ''' <summary>
        ''' Member record item ID to "groupID:memberID:guid"; the source from which a group's list
        ''' is rebuilt.
        ''' </summary>
        Private m_idmap As New Hashtable

        ''' <summary>
        ''' Both IDs stay 0 until OnCacheItemChanged looks them up; m_GroupBOID of 0 makes every ID
        ''' count as a group.
        ''' </summary>
        Private m_BOID As Long = 0
        Private m_GroupBOID As Long = 0

        ''' <summary>
        ''' An ID whose business object is the group one is expanded: members of m_GroupMembers
        ''' under its GUID are appended, then each record member from m_BOGMembers is visited
        ''' recursively. Any other ID is a leaf and appends itself. HT holds IDs already written, so
        ''' each appears once.
        ''' </summary>
        Private Sub AddMembersIDs(ByVal groupmembers As Hashtable, ByVal HT As Hashtable, ByVal id As Long, ByVal sb As StringBuilder)
            If HT.ContainsKey(id) = False Then
                If m_GroupBOID = 0 OrElse Portal.GetItemBOID(id) = m_GroupBOID Then
                    Dim guid As String = Portal.GetItemGUIDbyID(id)
                    If groupmembers.ContainsKey(guid) Then
                        For Each de As DictionaryEntry In DirectCast(groupmembers(guid), Hashtable)
                            Dim itemid As Long = Portal.ConfigurationInfo.GetIDFromGUID(CStr(de.Key))
                            If HT.ContainsKey(itemid) = False Then
                                ' Comma only between entries: members 7 then 9 give "7,9".
                                If sb.Length > 0 Then sb.Append(",")
                                sb.Append(CStr(itemid))
                                HT(itemid) = 1
                            End If
                        Next
                    End If

                    ' m_BOGMembers is keyed by ID, so the GUID is mapped back first; a group with
                    ' no records yields Nothing and no recursion.
                    Dim L As ArrayList = DirectCast(m_BOGMembers(Portal.ConfigurationInfo.GetIDFromGUID(guid)), ArrayList)
                    If L IsNot Nothing Then
                        For Each iid As Long In L
                            AddMembersIDs(groupmembers, HT, iid, sb)
                        Next
                    End If
                Else
                    If sb.Length > 0 Then sb.Append(",")
                    sb.Append(id)
                    HT(id) = 1

                End If
            End If

        End Sub

        Friend Function GetBusinessObjectGroupMembersIDs(ByVal groupmembers As Hashtable, ByVal CGGUID As String) As String
            Dim sb As New StringBuilder
            Dim HT As New Hashtable
            AddMembersIDs(groupmembers, HT, Portal.GetItemIDbyGUID(CGGUID), sb)
            Return sb.ToString

        End Function


        ''' <summary>
        ''' Same walk as AddMembersIDs but writes GUIDs. With FlattenHierarchy False, record members
        ''' are written as GUIDs one level deep, nested groups included, without expanding them.
        ''' </summary>
        Private Sub AddMembersGUIDs(ByVal groupmembers As Hashtable, ByVal HT As Hashtable, ByVal id As Long, ByVal sb As StringBuilder,
                                   Optional ByVal FlattenHierarchy As Boolean = True)
            If HT.ContainsKey(id) = False Then
                If m_GroupBOID = 0 OrElse Portal.GetItemBOID(id) = m_GroupBOID Then
                    Dim guid As String = Portal.GetItemGUIDbyID(id)
                    If groupmembers.ContainsKey(guid) Then
                        For Each de As DictionaryEntry In DirectCast(groupmembers(guid), Hashtable)
                            Dim itemid As Long = Portal.ConfigurationInfo.GetIDFromGUID(CStr(de.Key))
                            If HT.ContainsKey(itemid) = False Then
                                If sb.Length > 0 Then sb.Append(",")
                                sb.Append(CStr(de.Key))
                                HT(itemid) = 1
                            End If
                        Next
                    End If

                    Dim L As ArrayList = DirectCast(m_BOGMembers(Portal.ConfigurationInfo.GetIDFromGUID(guid)), ArrayList)
                    If L IsNot Nothing Then
                        For Each iid As Long In L
                            If FlattenHierarchy Then
                                AddMembersGUIDs(groupmembers, HT, iid, sb, True)
                            Else
                                If sb.Length > 0 Then sb.Append(",")
                                sb.Append(Portal.ConfigurationInfo.GetGUIDFromID(iid))
                                HT(iid) = 1

                            End If
                        Next
                    End If
                Else
                    If sb.Length > 0 Then sb.Append(",")
                    sb.Append(Portal.ConfigurationInfo.GetGUIDFromID(id))
                    HT(id) = 1

                End If
            End If

        End Sub

        Friend Function GetAdditionalBusinessObjectGroupMembersGUIDs(ByVal groupmembers As Hashtable, ByVal CGGUID As String) As String
            Dim sb As New StringBuilder
            Dim HT As New Hashtable
            AddMembersGUIDs(groupmembers, HT, Portal.GetItemIDbyGUID(CGGUID), sb, False)
            Return sb.ToString
        End Function

        Friend Function GetBusinessObjectGroupMembersGUIDs(ByVal groupmembers As Hashtable, ByVal CGGUID As String) As String
            Dim sb As New StringBuilder
            Dim HT As New Hashtable
            AddMembersGUIDs(groupmembers, HT, Portal.GetItemIDbyGUID(CGGUID), sb, True)
            Return sb.ToString

        End Function

        Protected Overrides Sub OnCacheItemChanged(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo)
            ' m_BOID is 0 until first resolved and -1 once resolution failed, after which all
            ' changes are ignored until the next OnInit.
            If m_BOID = 0 Then
                Try
                    ' Any failed lookup leaves m_BOID at -1, which disables further updates until
                    ' OnInit.
                    m_GroupBOID = Portal.GetItemIDbyGUID("957f6f11-c47e-4237-aab4-8cf31318fd22")
                    m_BOID = Portal.GetItemIDbyGUID("86511727-6d14-4c57-a2fb-69d8424aca90")
                Catch
                    m_BOID = -1
                End Try

            ElseIf m_BOID = -1 Then
                Exit Sub
            End If
            ' Only member records are tracked; changes to items of other business objects are
            ' ignored.
            If boi.ID = m_BOID Then
                Dim gid As Long = Portal.Cache.GetItemID(ItemID, "[{BusinessObjectGroupMember_Group_Item_ID}]")
                Dim memberid As Long = Portal.Cache.GetItemID(ItemID, "[{BusinessObjectGroupMember_Member_Item_ID}]")
                Dim boguid As String = Portal.Cache.GetItemText(ItemID, "[{BusinessObjectGroupMember_BusinessSolution_Guid}]")
                Dim L As ArrayList = DirectCast(m_BOGMembers(gid), ArrayList)
                If L Is Nothing Then
                    L = New ArrayList
                    m_BOGMembers(gid) = L
                End If
                ' A member is listed once per group even if several records name it.
                If L.IndexOf(memberid) < 0 Then
                    L.Add(memberid)
                End If
                ' m_idmap is updated before the old group is rebuilt, so a record moved from group
                ' 4 to 6 drops out of 4's list, while a record staying in 4 is rebuilt back into
                ' it.
                Dim oldEntry As Object = m_idmap(ItemID)
                m_idmap(ItemID) = gid & ":" & memberid & ":" & boguid
                If oldEntry IsNot Nothing Then
                    RecomputeAfterDelete(CLng(Split(CStr(oldEntry), ":")(0)))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Replaces the group's list with one rebuilt from every record in m_idmap that names this
        ''' group; a group without a list is left alone.
        ''' </summary>
        Private Sub RecomputeAfterDelete(ByVal groupid As Long)
            If m_BOGMembers.ContainsKey(groupid) Then
                Dim L As New ArrayList
                m_BOGMembers(groupid) = L


                Dim sid As String = CStr(groupid)
                For Each de As DictionaryEntry In m_idmap
                    Dim tb() As String = Split(CStr(de.Value), ":")
                    If tb(0) = sid Then
                        Dim itemid As Long = CLng(tb(1))
                        If L.Contains(itemid) = False Then
                            L.Add(itemid)
                        End If
                    End If
                Next

            End If
        End Sub

        Protected Overrides Sub OnCacheItemRemoved(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo)
            If m_idmap.ContainsKey(ItemID) Then
                Dim tb() As String = Split(CStr(m_idmap(ItemID)), ":")
                ' Only the group ID is needed to rebuild; the record's own entry goes first so its
                ' member no longer counts.
                Dim gid As Long = CLng(tb(0)) : Dim memberid As Long = CLng(tb(1)) : Dim boguid As String = tb(2)
                m_idmap.Remove(ItemID)

                RecomputeAfterDelete(gid)

            End If
        End Sub

        ''' <summary>
        ''' Resets all state, which also forces the business object IDs to be looked up again, then
        ''' replays every cached member record through OnCacheItemChanged. An exception stops the
        ''' replay and is swallowed, leaving the tables filled only up to that point.
        ''' </summary>
        Protected Overrides Sub OnInit()
            m_BOID = 0
            m_idmap.Clear()
            m_BOGMembers.Clear()
            Try


                If Me.Portal.ConfigurationInfo.BusinessObjectInfos.Exists("86511727-6d14-4c57-a2fb-69d8424aca90") Then
                    Dim bo As BusinessObjectInfo = Me.Portal.ConfigurationInfo.BusinessObjectInfos("86511727-6d14-4c57-a2fb-69d8424aca90")

                    For Each id As Long In Me.Portal.Cache.GetCachedIDs(bo.ID)
                        OnCacheItemChanged(id, bo)
                    Next
                End If
            Catch

            End Try
        End Sub

    End Class


End Namespace
