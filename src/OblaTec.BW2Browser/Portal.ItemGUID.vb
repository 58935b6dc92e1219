Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools

Partial Public Class Portal

    ''' <summary>
    ''' The GUID of an item (or of a business object) by its ID; the inverse of GetItemIDbyGUID.
    ''' ID 0 gives "". The answer is cached; an unknown ID throws ArgumentException.
    ''' </summary>
    Public Function GetItemGUIDbyID(ByVal ID As Long) As String
        If ID = 0 Then Return ""
        If Me.ConfigurationInfo.BusinessObjectInfos.Exists(ID) Then
            Return Me.ConfigurationInfo.BusinessObjectInfos(ID).GUID
        End If
        If Me.Cache.IsCached(ID) Then
            Return Me.Cache.GetItemGuid(ID)
        End If
        If Me.m_GUIDCache.ContainsKey(ID) Then
            Return CStr(Me.m_GUIDCache(ID))
        End If

        Dim rs As ResultSet
        Using dbs As DBScript = Me.CreateDBScript()
            dbs.AutomaticCacheUpdate = False
            dbs.AddSelect("item", "SELECT Item_Guid, Item_BOID FROM tbw2Items WHERE Item_ID=@1", ID)
            rs = dbs.Execute
        End Using
        If Not rs.HasData("item") Then Throw New System.ArgumentException("item not found")
        Dim GUID As String = CStr(rs.GetValue("item", "Item_Guid"))
        SetItemCache(ID, CLng(rs.GetValue("item", "Item_BOID")), GUID)
        Return GUID
    End Function

    ''' <summary>
    ''' The GUID of an item as far as it is known without asking the server: a business object,
    ''' a cached item or one looked up before; "" otherwise.
    ''' </summary>
    Public Function TryGetItemGUIDbyID(ByVal ID As Long) As String
        If ID = 0 Then Return ""
        If Me.ConfigurationInfo.BusinessObjectInfos.Exists(ID) Then
            Return Me.ConfigurationInfo.BusinessObjectInfos(ID).GUID
        End If
        If Me.Cache.IsCached(ID) Then
            Return Me.Cache.GetItemGuid(ID)
        End If
        If Me.m_GUIDCache.ContainsKey(ID) Then
            Return CStr(Me.m_GUIDCache(ID))
        End If
        Return ""
    End Function

End Class
