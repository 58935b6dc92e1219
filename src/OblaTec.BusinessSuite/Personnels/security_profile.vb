' Adds extra SQL to the save and delete scripts. SecurityProfile copies its solution GUID onto its
' role rows, and PersonnelToRoleGroupAssignment queues the permission sync procedure after each
' save and delete.
Namespace Personnels

Public Class SecurityProfile
	Inherits TeamBase

	Protected Overrides Sub OnSaveInternal(dbs As OblaTec.BW2Browser.Database.DBScript, propertyResolver As System.Collections.Hashtable)
		MyBase.OnSaveInternal(dbs, propertyResolver)
		' Runs only once the item has an ID, because the UPDATE is keyed on it.
		If Me.ID <> 0 Then
			Dim GuidValue = "NULL"
			If Not Me.Properties("RoleGroup_BusinessSolution_Guid").IsEmpty Then
				' An empty GUID writes NULL; otherwise the value is quoted with its single quotes
				' doubled.
				GuidValue = "'" & Replace(CStr(Me.Properties("RoleGroup_BusinessSolution_Guid").Value), "'", "''") & "'"
			End If
			dbs.AddSQL("UPDATE tbw2RoleGroupsRoles SET RoleGroupRole_BusinessSolution_Guid=" & GuidValue & " WHERE RoleGroupRole_RoleGroup_ID=" & Me.ID)
		End If
	End Sub

End Class

Public Class PersonnelToRoleGroupAssignment
	Inherits OblaTec.BW2Browser.BusinessObjects.BusinessItem

	Protected Overrides Sub OnSaveInternal(dbs As OblaTec.BW2Browser.Database.DBScript,
										   propertyResolver As Hashtable)
		MyBase.OnSaveInternal(dbs, propertyResolver)
		' An error raised by the procedure is ignored and does not stop the save script.
		dbs.AddSQLIgnoreException("exec dbo.BW2_SyncvNextPermissions")
	End Sub

	Public Shared Sub OnDeleteItem(ItemID As Long,
			BOI As OblaTec.BW2Browser.Infos.BusinessObjectInfo, DeleteInfo As OblaTec.BW2Browser.DeleteInfo)
		' The sync is added to the delete script, and the base delete handling runs afterwards.
		DeleteInfo.AdditionalDBScript.AddSQLIgnoreException("exec dbo.BW2_SyncvNextPermissions")

		OblaTec.BW2Browser.Tools.ReflectionInfo.InvokeBaseClass()
	End Sub

End Class

End Namespace
