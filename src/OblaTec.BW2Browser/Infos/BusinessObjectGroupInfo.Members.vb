Namespace Infos
Partial Public Class BusinessObjectGroupInfo

	''' <summary>
	''' The IDs of the business objects in this group, comma-separated.
	''' </summary>
	Public ReadOnly Property MembersID() As String
		Get
			Return Portal.ConfigurationInfo.BusinessObjectInfos.GetGroupMembersID(GUID)
		End Get
	End Property

	''' <summary>
	''' The GUIDs of the business objects in this group, comma-separated.
	''' </summary>
	Public ReadOnly Property MembersGUID() As String
		Get
			Return Portal.ConfigurationInfo.BusinessObjectInfos.GetGroupMembersGUID(GUID)
		End Get
	End Property

	''' <summary>
	''' The business objects of this group, in the order of MembersID. IDs no longer configured
	''' are skipped.
	''' </summary>
	Public Function Members() As BusinessObjectInfo()
		Dim result As New List(Of BusinessObjectInfo)
		Dim infos As BusinessObjectInfos = Portal.ConfigurationInfo.BusinessObjectInfos
		For Each id As Long In GetMemberIds()
			If infos.Exists(id) Then result.Add(infos(id))
		Next
		Return result.ToArray()
	End Function

	''' <summary>
	''' The members as listed by GetAdditionalGroupMembersGUID: nested groups stay groups, not
	''' expanded into their members. GUIDs no longer configured are skipped.
	''' </summary>
	Public ReadOnly Property AdditionalGroupMembers() As IBrowseable()
		Get
			Dim result As New List(Of IBrowseable)
			Dim config As ConfigurationInfo = Portal.ConfigurationInfo
			For Each memberGuid As String In config.BusinessObjectInfos.GetAdditionalGroupMembersGUID(GUID).Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
				If config.BusinessObjectInfos.Exists(memberGuid) Then
					result.Add(config.BusinessObjectInfos(memberGuid))
				ElseIf config.BusinessObjectGroupInfos.Exists(memberGuid) Then
					result.Add(config.BusinessObjectGroupInfos(memberGuid))
				End If
			Next
			Return result.ToArray()
		End Get
	End Property

	''' <summary>
	''' The IDs (comma-separated) of the members whose items the current user may read. A member
	''' without security group is readable.
	''' </summary>
	Public ReadOnly Property MembersIDWithReadAccess() As String
		Get
			Dim ids As New List(Of String)
			For Each boi As BusinessObjectInfo In Members()
				Dim sg As String = boi.SecurityGroupGUID
				If String.IsNullOrEmpty(sg) OrElse Portal.User.HasPermission(sg, Nortavex.ObjectModel.ItemPermission.Read, boi) Then
					ids.Add(boi.ID.ToString(Globalization.CultureInfo.InvariantCulture))
				End If
			Next
			Return String.Join(",", ids)
		End Get
	End Property

	''' <summary>
	''' True when every member caches the field (compared ignoring case). A group without
	''' members caches nothing.
	''' </summary>
	Public Function IsFieldCached(ByVal FieldName As String) As Boolean
		If String.IsNullOrEmpty(FieldName) Then Return False
		Dim members As BusinessObjectInfo() = Me.Members()
		If members.Length = 0 Then Return False
		For Each boi As BusinessObjectInfo In members
			Dim found As Boolean = False
			For Each cp As BusinessObjectInfo.CachedPropertyInfo In boi.m_CachedProperties
				If String.Equals(cp.Name, FieldName, StringComparison.InvariantCultureIgnoreCase) Then
					found = True
					Exit For
				End If
			Next
			If Not found Then Return False
		Next
		Return True
	End Function

End Class
End Namespace
