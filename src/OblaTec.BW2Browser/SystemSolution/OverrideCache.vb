' Keeps in-memory indexes built from the cached items of one business object, found by a fixed
' GUID, where each item names a target item GUID, an optional patch text and an owning business
' object GUID. OnInit clears the indexes and replays OnCacheItemChanged over every cached ID of
' that business object, and the change and removal callbacks keep them current afterwards.
' IsOverridden and GetPatch answer by target item ID. Two reverse maps keyed by setting item ID
' let a change or removal undo exactly what that item added before.
Namespace SystemSolution
    Public Class OverrideCache
        Inherits CacheBasedOptimizer
        ''' <summary>
        ''' Maps target item ID to target item GUID; a key here is all IsOverridden checks.
        ''' </summary>
        Private m_ID_Keys As New Hashtable
        ''' <summary>
        ''' Maps setting item ID to the target item ID it resolved to, so its entries can be undone
        ''' later.
        ''' </summary>
        Private m_GUID_Keys As New Hashtable
        Private m_Guid_Patch As New Hashtable
        Private m_boGuidsItemGuids As New Tools.MultiValueHashtable(True)
        ''' <summary>
        ''' Maps setting item ID to the business object GUID it was filed under, so the old grouping
        ''' can be removed.
        ''' </summary>
        Private m_reverseBOGIG As Hashtable = New Hashtable()

        Public Default ReadOnly Property IsOverridden(ItemID As Int64) As Boolean
            Get
                Return m_ID_Keys.ContainsKey(ItemID)
            End Get
        End Property

        ''' <summary>
        ''' A missing key makes the Hashtable lookup yield Nothing, so this returns Nothing when no
        ''' patch was stored.
        ''' </summary>
        Public Function GetPatch(ItemID As Int64) As String
            Return CStr(m_Guid_Patch(ItemID))
        End Function

        Public Function GetOverriddenItemGuids(boi As Infos.BusinessObjectInfo) As Tools.Table

            Dim overriddenItemGuids As Tools.Table = New Tools.Table()
            overriddenItemGuids.Columns.Add("BusinessObjectSetting_Item_Guid", BW2Global.DataTypeEnum.tString)

            Dim ItemsInBusObj As ArrayList = m_boGuidsItemGuids.ItemArrayList(boi.GUID)

            If ItemsInBusObj Is Nothing OrElse ItemsInBusObj.Count = 0 Then Return overriddenItemGuids

            ' Rows are allocated for every setting of this business object and only flagged ones
            ' are written from row 0, so trailing unused rows are deleted afterwards: 5 settings
            ' with 2 flagged keep rows 0 and 1.
            overriddenItemGuids.Rows.Add(ItemsInBusObj.Count)
            Dim j As Integer = 0

            For i As Integer = 0 To ItemsInBusObj.Count - 1
                If Me.Portal.Cache.GetItemBoolean(CLng(ItemsInBusObj(i)), "[{BusinessObjectSetting_Overridden}]") Then

                    overriddenItemGuids.SetValue(j, 0,
                        Me.Portal.Cache.GetItemText(CLng(ItemsInBusObj(i)), "[{BusinessObjectSetting_Item_Guid}]"))
                    j = j + 1
                End If
            Next

            While (overriddenItemGuids.RowCount > j)
                overriddenItemGuids.DeleteRow(overriddenItemGuids.RowCount - 1)
            End While

            Return overriddenItemGuids

        End Function

        ''' <summary>
        ''' 0 means not looked up yet; -1 means the lookup failed or found nothing, which stops
        ''' retries until OnInit resets it.
        ''' </summary>
        Private m_BOID As Int64 = 0

        Protected Overrides Sub OnCacheItemChanged(ItemID As Long, boi As Infos.BusinessObjectInfo)
            If (m_BOID = 0) Then
                Try
                    m_BOID = Me.Portal.GetItemIDbyGUID("ffa6e226-5ddb-498c-94c7-c123e4fe352f")
                Catch
                End Try
                If (m_BOID = 0) Then m_BOID = -1
            End If

            If boi.ID = m_BOID Then
                ' Old entries go first, so a setting whose target GUID or patch changed leaves
                ' nothing stale.
                If m_GUID_Keys.ContainsKey(ItemID) Then
                    m_ID_Keys.Remove(m_GUID_Keys(ItemID))
                    m_Guid_Patch.Remove(m_GUID_Keys(ItemID))
                    m_GUID_Keys.Remove(ItemID)
                End If
                Dim strItemGuid As String
                strItemGuid = Me.Portal.Cache.GetItemText(ItemID, "[{BusinessObjectSetting_Item_Guid}]")

                Dim strPatch As String = Me.Portal.Cache.GetItemText(ItemID, "[{BusinessObjectSetting_Patch}]")

                If m_reverseBOGIG.ContainsKey(ItemID) Then
                    m_boGuidsItemGuids.Remove(CStr(m_reverseBOGIG.Item(ItemID)), ItemID)
                End If
                m_boGuidsItemGuids.Add(Me.Portal.Cache.GetItemText(ItemID, "[{BusinessObjectSetting_BusinessObject_Guid}]"), ItemID)
                m_reverseBOGIG.Item(ItemID) = Me.Portal.Cache.GetItemText(ItemID, "[{BusinessObjectSetting_BusinessObject_Guid}]")

                ' If the target GUID cannot be resolved, the exception is swallowed, and the item
                ' stays grouped but is not marked overridden.
                Try
                    Dim id As Long = Me.Portal.GetItemIDbyGUID(strItemGuid)
                    m_ID_Keys(id) = strItemGuid

                    m_GUID_Keys(ItemID) = id
                    ' A patch is kept only when the text differs from the literal field token.
                    If strPatch <> "[{BusinessObjectSetting_Patch}]" Then
                        m_Guid_Patch(id) = strPatch
                        Me.Portal.Application.BusinessItems().m_specClasses.Remove(id)
                    End If

                Catch ex As Exception
                End Try
            End If
        End Sub


        Protected Overrides Sub OnCacheItemRemoved(ItemID As Long, boi As Infos.BusinessObjectInfo)
            If m_GUID_Keys.ContainsKey(ItemID) Then
                m_ID_Keys.Remove(m_GUID_Keys(ItemID))
                m_Guid_Patch.Remove(m_GUID_Keys(ItemID))
                ' Unlike a change, removal drops the m_specClasses entry even when no patch was
                ' stored.
                Me.Portal.Application.BusinessItems().m_specClasses.Remove(CLng(m_GUID_Keys(ItemID)))
                m_GUID_Keys.Remove(ItemID)
            End If

            If m_reverseBOGIG.ContainsKey(ItemID) Then
                m_boGuidsItemGuids.Remove(CStr(m_reverseBOGIG.Item(ItemID)), ItemID)
                m_reverseBOGIG.Remove(ItemID)
            End If
        End Sub

        Protected Overrides Sub OnInit()
            MyBase.OnInit()
            m_BOID = 0
            m_ID_Keys.Clear()
            m_GUID_Keys.Clear()
            m_Guid_Patch.Clear()
            m_boGuidsItemGuids = New Tools.MultiValueHashtable(True)
            m_reverseBOGIG.Clear()
            ' Any exception stops the replay and is swallowed, leaving the indexes partly rebuilt.
            Try
                If Me.Portal.ConfigurationInfo.BusinessObjectInfos.Exists("ffa6e226-5ddb-498c-94c7-c123e4fe352f") Then ' "Solution Developer"
                    With Me.Portal.ConfigurationInfo.BusinessObjectInfos("ffa6e226-5ddb-498c-94c7-c123e4fe352f")    ' "Solution Developer"
                        For Each Id As Long In Me.Portal.Cache.GetCachedIDs(.ID)
                            OnCacheItemChanged(Id, Me.Portal.ConfigurationInfo.BusinessObjectInfos("ffa6e226-5ddb-498c-94c7-c123e4fe352f"))    ' "Solution Developer"
                        Next
                    End With
                End If
            Catch ex As Exception
            End Try
        End Sub
    End Class
End Namespace
