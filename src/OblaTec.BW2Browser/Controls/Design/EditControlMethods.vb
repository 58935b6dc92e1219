' Holds shared layout spacing values and two helpers: one adds role, access and SQL statement
' columns to a table, the other reports whether a named property has a browse link on one business
' object or on any member of a group.
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Infos

Namespace Controls.Design
    Friend Class EditControlMethods
        Public Shared DistVertical As Integer = 2
        Public Shared DistHorizontal As Integer = 4
        Public Shared UppOffset As Integer = 10
        Public Shared BoolWidth As Integer = 107

        Public Shared Sub AddSecurityFields(tb As Table)
            tb.Columns.Add("Role_Guid", Global.OblaTec.BW2Global.DataTypeEnum.tUniqueID)
            tb.Columns.Add("Access", Global.OblaTec.BW2Global.DataTypeEnum.tInteger)
            tb.Columns.Add("SQLStatement", Global.OblaTec.BW2Global.DataTypeEnum.tString)
        End Sub

        Public Shared Function IsPropertyAbleToBrowse(Browesable As IBrowseable, BOInfos As BusinessObjectInfos, PropertyName As String) As Boolean

            If Browesable Is Nothing Then Return False

            ' Nothing becomes empty, then the name is trimmed and lower-cased with the invariant
            ' culture, so " Name " and "name" look up the same key.
            PropertyName = If(PropertyName, "").Trim.ToLower(Globalization.CultureInfo.InvariantCulture)

            If TypeOf Browesable Is BusinessObjectInfo Then
                With CType(Browesable, BusinessObjectInfo)
                    ' A match needs both the property and a non-empty browse GUID.
                    If .PropertyInfos.KeyExists(PropertyName) AndAlso .PropertyInfos(PropertyName).m_BrowseGUID <> "" Then Return True
                End With
            ElseIf TypeOf Browesable Is BusinessObjectGroupInfo Then
                ' A group needs the info collection to resolve its members, so without it the
                ' result is False.
                If BOInfos Is Nothing Then Return False
                ' MembersGUID is split on commas, and the first member with a matching browse link
                ' returns True.
                For Each GUID As String In Split(CType(Browesable, BusinessObjectGroupInfo).MembersGUID, ",")
                    With BOInfos(GUID)
                        If .PropertyInfos.KeyExists(PropertyName) AndAlso .PropertyInfos(PropertyName).m_BrowseGUID <> "" Then Return True
                    End With
                Next
            End If
            ' Any other IBrowseable type, or a group with no match, gives False.
            Return False

        End Function

    End Class
End Namespace
