Namespace Infos
    Partial Public Class ConfigurationInfo

        ''' <summary>
        ''' The ID of the item or business object with this GUID; 0 for an empty GUID.
        ''' </summary>
        Public Function GetIDFromGUID(ByVal GUID As String) As Long
            If String.IsNullOrEmpty(GUID) Then Return 0
            Return m_Portal.GetItemIDbyGUID(GUID)
        End Function

        ''' <summary>
        ''' The GUID of the item or business object with this ID; "" for ID 0.
        ''' </summary>
        Public Function GetGUIDFromID(ByVal ID As Long) As String
            Return m_Portal.GetItemGUIDbyID(ID)
        End Function

    End Class
End Namespace
