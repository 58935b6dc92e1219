' Keeps a user's role memberships and the per-role permission settings, and saves and loads those
' settings in a binary form. UserRoles stores role GUIDs in a growable array with a hashtable
' index, so it can reject duplicates and answer IsInRole by lookup. UserRoleSecuritySettings is a
' list of UserRoleSecuritySetting entries, each mapping an ItemPermission to a condition string.
' When saving, the list writes its count and then has each entry write itself. Reading must
' consume the fields in exactly the order they were written.
Imports Nortavex.ObjectModel
Imports System.IO
Imports OblaTec.BW2Browser.Logging
Imports System.Web

Namespace Infos

#Region " Roles / Securitygroups "
	Friend Class UserRoles
		Private Const GUIDEveryone As String = "3e2daca3-348f-49f8-80b6-6caeffce76fe"

		Private m_OverHead As Integer = 5
		Private m_Items() As UserRole = New UserRole() {}
		Private m_Count As Integer
		''' <summary>
		''' Maps each role GUID to its index in m_Items and is the only structure IsInRole consults.
		''' </summary>
		Private m_GUIDs As Hashtable
		Friend Sub New()
			Clear()
		End Sub
		Friend Sub Clear()
			ReDim m_Items(-1)
			m_GUIDs = New Hashtable
			m_Count = 0
		End Sub
		Friend Sub Add(ByVal RoleGUID As String)
			If m_GUIDs.ContainsKey(RoleGUID) Then
				Throw New ArgumentException("this RoleGUID already exists")
			End If
			' The array grows in steps of m_OverHead: starting empty (upper bound -1, count 0),
			' the first Add resizes it to indexes 0..4, and the sixth Add grows it to 0..9.
			If m_Items.GetUpperBound(0) < m_Count Then
				ReDim Preserve m_Items(m_Items.GetUpperBound(0) + m_OverHead)
			End If
			m_Items(m_Count) = New UserRole(RoleGUID)
			m_GUIDs.Add(RoleGUID, m_Count)
			m_Count = m_Count + 1
		End Sub
		Public Function IsInRole(ByVal RoleGUID As String) As Boolean
			' Membership in this constant role is granted without consulting the stored GUIDs.
			If RoleGUID = GUIDEveryone Then Return True

			Dim bResult As Boolean = m_GUIDs.ContainsKey(RoleGUID)
			' This specific role counts only when the user holds it and either the client license
			' allows development or the current portal user is an API user.
			If bResult AndAlso RoleGUID = "e9454279-6ebb-4c73-86db-0e23515a124c" Then
				Return ClientLicenseChecker.Instance.LicenseInfo.DevelopmentAllowed OrElse Portal.CurrentInstance.User.IsAPIUser
			Else
				Return bResult
			End If
		End Function
	End Class

	Friend Class UserRole
		Private m_GUID As String
		Friend Sub New(ByVal RoleGUID As String)
			m_GUID = RoleGUID
		End Sub
		Public ReadOnly Property GUID() As String
			Get
				Return m_GUID
			End Get
		End Property
	End Class

	''' <summary>Details of a CMS role's security settings.
	''' </summary>
	''' <remarks>This stores the permissions specified if no Condition (enhanced security) applies, such as 'editable' on an Article object,
	''' or 'delete' on a document.</remarks>
	Friend Class UserRoleSecuritySettings

		Private m_OverHead As Integer = 5
		Private m_Items() As UserRoleSecuritySetting = New UserRoleSecuritySetting() {}
		Private m_Count As Integer

		Friend Sub New()
			Clear()
		End Sub

		''' <summary>
		''' Writes the count first so that ReadFromStream knows how many entries follow.
		''' </summary>
		Friend Sub WriteToStream(bw As BinaryWriter)
			Dim i As Integer

			bw.Write(m_Count)
			For i = 0 To m_Count - 1
				m_Items(i).WriteToStream(bw)
			Next
		End Sub

		Friend Sub ReadFromStream(br As BinaryReader)
			Dim i As Integer

			Clear()

			m_Count = br.ReadInt32
			' With a count of zero this sizes the array to -1, leaving it empty, like Clear does.
			ReDim m_Items(m_Count - 1)
			For i = 0 To m_Count - 1
				m_Items(i) = New UserRoleSecuritySetting(br)
			Next
		End Sub

		Public ReadOnly Property Count As Integer
			Get
				Return m_Count
			End Get
		End Property
		Default Public ReadOnly Property Item(ByVal Index As Integer) As UserRoleSecuritySetting
			Get
				If Index >= 0 AndAlso Index < m_Count Then
					Return m_Items(Index)
				Else
					Throw New ArgumentException("index out of range")
				End If
			End Get
		End Property

		Friend Sub Clear()
			ReDim m_Items(-1)
			m_Count = 0
		End Sub
		Friend Sub Add(URSS As UserRoleSecuritySetting)
			If m_Items.GetUpperBound(0) < m_Count Then
				ReDim Preserve m_Items(m_Items.GetUpperBound(0) + m_OverHead)
			End If
			m_Items(m_Count) = URSS
			m_Count += 1
		End Sub
	End Class

	Friend Class UserRoleSecuritySetting
		Friend m_GUID As String
		Friend m_RoleGUID As String
		Friend m_SecurityGroupGUID As String
		''' <summary>
		''' Each permission is stored once, with its condition string, which may be Nothing.
		''' </summary>
		Private Permissions As New Dictionary(Of Nortavex.ObjectModel.ItemPermission, String)

		Friend Sub New() : End Sub
		Friend Sub New(br As BinaryReader)
			ReadFromStream(br)
		End Sub

		Friend Sub Clear()
			Permissions.Clear()
		End Sub

		Friend Sub AddPermission(permission As ItemPermission, condition As String)
			If Permissions.ContainsKey(permission) Then
				' Duplicates throw here, whereas ReadFromStream overwrites them silently through
				' the indexer.
				Throw New ArgumentException($"Permission [{permission}] already exists")
			End If
			Permissions.Add(permission, condition)
		End Sub

		Friend Function PermissionExists(permission As ItemPermission) As Boolean
			Return Permissions.ContainsKey(permission)
		End Function

		Friend Function GetCondition(permission As ItemPermission) As String
			Return Permissions(permission)
		End Function

		Friend Sub WriteToStream(bw As BinaryWriter)
			bw.Write(m_GUID)
			' Keeps a placeholder string in the stream layout so that ReadFromStream's field order
			' still lines up.
			bw.Write("")   ' backward compatibility : readfrom stream reads an extra string (unused var)

			' BinaryWriter cannot write a null string, so Nothing is saved as "" and comes back as
			' "" rather than Nothing.
			If m_RoleGUID Is Nothing Then
				bw.Write("")
			Else
				bw.Write(m_RoleGUID)
			End If
			If m_SecurityGroupGUID Is Nothing Then
				bw.Write("")
			Else
				bw.Write(m_SecurityGroupGUID)
			End If

			bw.Write(Permissions.Count)

			For Each kvp In Permissions
				' Permissions are saved by enum name rather than by numeric value.
				bw.Write(kvp.Key.ToString)
				If kvp.Value Is Nothing Then
					bw.Write("")
				Else
					bw.Write(kvp.Value)
				End If
			Next
		End Sub

		Friend Sub ReadFromStream(br As BinaryReader)
			Dim perm As ItemPermission

			Clear()

			m_GUID = br.ReadString
			br.ReadString()   ' Unused leftover
			m_RoleGUID = br.ReadString
			m_SecurityGroupGUID = br.ReadString

			' The For bound is evaluated once, so the count is read a single time before the
			' pairs.
			For i = 0 To br.ReadInt32 - 1
				Dim permStr As String = br.ReadString
				Dim permCondition As String = br.ReadString
				' Both strings of every pair are read even when the name no longer parses, so the
				' stream stays aligned and unknown permissions are simply dropped.
				If System.Enum.TryParse(Of Nortavex.ObjectModel.ItemPermission)(permStr, perm) Then
					Permissions(perm) = permCondition
				End If
			Next
		End Sub
	End Class
#End Region

End Namespace
