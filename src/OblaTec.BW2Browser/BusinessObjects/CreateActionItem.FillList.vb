Imports OblaTec.BW2Browser.Infos

Namespace BusinessObjects

    Partial Friend Class CreateActionItem

        ''' <summary>
        ''' Lists every business object and business object group that items can be created of,
        ''' sorted by caption. Those that already have a create action in m_tbActions are left out,
        ''' so each type gets at most one.
        ''' </summary>
        Friend Sub FillList()
            Dim entries As New List(Of Tuple(Of String, String, String))
            For Each boi As BusinessObjectInfo In Portal.ConfigurationInfo.BusinessObjectInfos
                If boi.Type <> BusinessObjectInfo.ObjectType.Databound Then Continue For
                If m_tbActions IsNot Nothing AndAlso ExistsInTable(boi.GUID) Then Continue For
                entries.Add(Tuple.Create(boi.GUID, boi.CurrentCaption, boi.PictureKey))
            Next
            For Each bogi As BusinessObjectGroupInfo In Portal.ConfigurationInfo.BusinessObjectGroupInfos
                If m_tbActions IsNot Nothing AndAlso ExistsInTable(bogi.GUID) Then Continue For
                entries.Add(Tuple.Create(bogi.GUID, bogi.CurrentCaption, bogi.PictureKey))
            Next
            For Each e In entries.OrderBy(Function(x) x.Item2, StringComparer.CurrentCultureIgnoreCase)
                If Not m_ListAvailable.KeyExists(e.Item1) Then m_ListAvailable.Add(e.Item1, e.Item2, e.Item3)
            Next
        End Sub

    End Class

End Namespace
