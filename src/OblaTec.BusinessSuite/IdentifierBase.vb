' Keeps identifier items, rows of terpDimensions that form a parent/child tree, in step with their
' parent and their descendants. A new or re-parented item copies Identifier_BusinessObject_Guid
' from its parent, and that field is read-only while a parent is set. Before a save, a changed
' guid, or a switch from active to inactive, is pushed down to every descendant by UpdateChildren.
' UpdateChildren walks the tree with GetAllChildren and runs one batched UPDATE in its own
' transaction. Saving and deleting also maintain the expanded hierarchy when the business object
' has one, and deleting an item that is still used in additional relations asks the user first.
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global

Public Class IdentifierBase
	Inherits BusinessSuiteBase
	''' <summary>
	''' Set to True in OnPropertyChanged when Dimension_Active goes from True to False, and read in
	''' OnBeforeSave; nothing in this class sets it back to False.
	''' </summary>
	Private m_SetChildrenInactive As Boolean = False

	Protected Overrides Sub OnCreate()
		MyBase.OnCreate()

		' The guid is inherited from the parent, so it can only be edited on a root item, one
		' whose parent is empty.
		Properties("Identifier_BusinessObject_Guid").ReadOnly = Not Properties("Dimension_Parent_Dimension_ID").IsEmpty
	End Sub

	Protected Overrides Sub OnBeforeLayout()
		MyBase.OnBeforeLayout()

		' OnSaveInternal also treats ID 0 as an item that is not saved yet; only such an item gets
		' the parent's guid filled in here.
		If ID = 0 Then
			If Not Properties("Dimension_Parent_Dimension_ID").IsEmpty Then
				' The parent is opened read-only just to copy its guid. A missing parent, or one
				' without that property, leaves the value unchanged.
				Dim parentItem As BusinessItem = OpenItem(CLng(Properties("Dimension_Parent_Dimension_ID").Value), BusinessItem.OpenStyle.OpenReadOnly, Nothing)
				If parentItem IsNot Nothing AndAlso parentItem.Properties.Exists("Identifier_BusinessObject_Guid") Then
					Properties("Identifier_BusinessObject_Guid").ManagedValue = parentItem.Properties("Identifier_BusinessObject_Guid").Value
				End If
			End If

			' A non-zero stored default for the parent is removed when a new item is laid out; a
			' zero value leaves the settings untouched.
			If UserSettings.GetLong("PropertyDefault.Dimension_Parent_Dimension_ID") <> 0 Then
				UserSettings.RemoveValue("PropertyDefault.Dimension_Parent_Dimension_ID")
			End If
		End If
	End Sub

	Protected Overrides Sub OnPropertyChanged(sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, OldValue As Object)
		MyBase.OnPropertyChanged(sender, OldValue)

		If sender.Name = "Dimension_Parent_Dimension_ID" Then
			' Keeps the read-only rule from OnCreate in step when the parent is set or cleared.
			Properties("Identifier_BusinessObject_Guid").ReadOnly = Not sender.IsEmpty
		End If

		If sender.Name = "Dimension_Active" Then
			' Only a True-to-False change sets the flag; going from False to True, or setting
			' False again, leaves it unchanged.
			If Not CBool(Properties("Dimension_Active").Value) AndAlso CBool(OldValue) Then
				m_SetChildrenInactive = True
			End If
		End If
	End Sub

	Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
		MyBase.OnBeforeSave(Cancel)

		If Not Cancel Then
			Dim sqlSetIdentifierBOGuid As String = Nothing

			' If this copy changes the guid, the block below pushes the parent's guid on to the
			' descendants as well.
			If Properties("Dimension_Parent_Dimension_ID").HasChanged AndAlso Not Properties("Dimension_Parent_Dimension_ID").IsEmpty Then
				Dim parentItem As BusinessItem = OpenItem(CLng(Properties("Dimension_Parent_Dimension_ID").Value), BusinessItem.OpenStyle.OpenReadOnly, Nothing)
				If parentItem IsNot Nothing AndAlso parentItem.Properties.Exists("Identifier_BusinessObject_Guid") Then
					Properties("Identifier_BusinessObject_Guid").ManagedValue = parentItem.Properties("Identifier_BusinessObject_Guid").Value
				End If
			End If

			' Apply changes to children
			If Properties("Identifier_BusinessObject_Guid").HasChanged Then
				' This stays Nothing unless the guid changed. An empty guid gives the SQL literal
				' NULL; otherwise the value is quoted with inner quotes doubled, so ab'c becomes
				' 'ab''c'.
				sqlSetIdentifierBOGuid = "NULL"
				If Not Properties("Identifier_BusinessObject_Guid").IsEmpty Then
					sqlSetIdentifierBOGuid = "'" & Properties("Identifier_BusinessObject_Guid").Value.ToString.Replace("'", "''") & "'"
				End If
			End If

			' A Dimension_ID of 0 skips the cascade. The statement ends in IN so that
			' UpdateChildren can append the list of child ids.
			If Not sqlSetIdentifierBOGuid Is Nothing AndAlso CLng(Properties("Dimension_ID").Value) <> 0 Then
				UpdateChildren(BusinessObject.Guid, CLng(Properties("Dimension_ID").Value), "UPDATE twofIdentifiers SET Identifier_BusinessObject_Guid = " & sqlSetIdentifierBOGuid & " WHERE Identifier_ID IN ")
			End If

			' Cascades only for an existing item that is still inactive at save time; reactivating
			' the item before saving skips the cascade, even though the flag stays set.
			If ID <> 0 AndAlso m_SetChildrenInactive AndAlso Not CBool(Properties("Dimension_Active").Value) Then
				UpdateChildren(BusinessObject.Guid, CLng(Properties("Dimension_ID").Value), "UPDATE terpDimensions SET Dimension_Active = 0 WHERE Dimension_ID IN ")
			End If
		End If
	End Sub

	Protected Overrides Sub OnSaveInternal(dbs As OblaTec.BW2Browser.Database.DBScript, propertyResolver As System.Collections.Hashtable)
		MyBase.OnSaveInternal(dbs, propertyResolver)

		' Rows are added to the same DBScript as the save. A new item has no ID yet, so it is
		' identified by a ResolveID built from its UniqueId.
		If HierarchicalTableTool.HasExpandedHierarchy(dbs.Portal, Me.BusinessObject.Guid) Then
			If Me.ID = 0 Then	' Create expanded hierarchy
				HierarchicalTableTool.AddExpandedHierarchy(dbs, Properties("Dimension_Parent_Dimension_ID").Value, New ResolveID(Me.UniqueId))
			ElseIf Properties("Dimension_Parent_Dimension_ID").HasChanged Then
				' Move in hierarchy
				HierarchicalTableTool.ChangeExpandedHierarchyParents(dbs, CLng(Properties("Dimension_Parent_Dimension_ID").Value), Me.ID)
			End If
		End If
	End Sub

	''' <summary>
	''' In interactive sessions, counts the additional relations that have the item on either side
	''' and whose other side joins to tbw2Items. Any match shows AskDeleteUsedIdentifier, and any
	''' answer other than OK cancels the delete by throwing BW2CancelledByUserException.
	''' </summary>
	Public Overloads Shared Sub OnDeleteItem(ItemID As Long, BOI As BusinessObjectInfo, DeleteInfo As BW2Browser.DeleteInfo)
		If DeleteInfo.Portal.Application.Interactive AndAlso CInt(DirectCast(BOI, StreamBasedInfo).Portal.GetSQLValue("SELECT COUNT(*) " _
																						& "FROM terpItemsAdditionalRelations " _
																						& "INNER JOIN tbw2Items ON Item_ID = CASE WHEN ItemAdditionalRelation_Related_Item_ID = " & ItemID _
																							& " THEN ItemAdditionalRelation_Item_ID " _
																							& "ELSE ItemAdditionalRelation_Related_Item_ID END " _
																						& "WHERE (ItemAdditionalRelation_Item_ID = " & ItemID _
																						& " OR ItemAdditionalRelation_Related_Item_ID = " & ItemID & ")")) > 0 Then
			If BW2Browser.Forms.MessageBoxButton.OK <> DeleteInfo.Portal.Application.StartItem.MsgBox("AskDeleteUsedIdentifier", "Delete", BW2Browser.Forms.MessageBoxStyle.Information, BW2Browser.Forms.MessageBoxButtonStyle.OKOnly, Nothing, String.Empty) Then
				Throw New BW2CancelledByUserException("User cancelled", Nothing)
			End If
		End If

		' The removal is queued on DeleteInfo.AdditionalDBScript rather than executed here.
		If HierarchicalTableTool.HasExpandedHierarchy(DeleteInfo.Portal, BOI.GUID) Then
			HierarchicalTableTool.RemoveExpandedHierarchy(DeleteInfo.AdditionalDBScript, ItemID)
		End If
	End Sub

	''' <summary>
	''' Loads every terpDimensions row of the business object boGuid into a tree keyed by
	''' Dimension_ID and Dimension_Parent_Dimension_ID, then collects all descendants of dimensionId
	''' but not dimensionId itself. For example, children 5 and 9 turn sqlSet into "... IN  (5,9)".
	''' With no descendants, nothing is run.
	''' </summary>
	Protected Shared Sub UpdateChildren(boGuid As String, dimensionId As Long, sqlSet As String)
		Dim dbs As DBScript = Portal.CurrentInstance.CreateDBScript()
		Dim currentItemId As Long = Portal.CurrentInstance.GetItemIDbyGUID(boGuid)
		Dim tbl As Table = dbs.Portal.GetTable("SELECT * FROM terpDimensions WHERE Dimension_BOID = " & currentItemId)

		Dim hierarchyTool As New HierarchicalTableTool(dbs.Portal, tbl, "Dimension_ID", "Dimension_Parent_Dimension_ID", "")
		Dim allChildrenDimensions As List(Of Long) = GetAllChildren(hierarchyTool, dimensionId)

		If allChildrenDimensions.Count > 0 Then
			Dim allChildrenStr As New List(Of String)
			For Each childDimensionId As Long In allChildrenDimensions.ToArray
				allChildrenStr.Add(childDimensionId.ToString)
			Next

			' This is a separate script with its own transaction, committed on Execute. It runs at
			' once, before the caller's save, and posts one UpdateEvent for each changed child.
			Using transactionUpdateChildren As DBScript = Portal.CurrentInstance.CreateDBScript()
				transactionUpdateChildren.AddBeginTransaction()
				transactionUpdateChildren.AddCommitAllTransactionsOnExecute()
				transactionUpdateChildren.AddSQL(sqlSet & " (" & Join(allChildrenStr.ToArray, ",") & ")")

				For Each childDimensionId As Long In allChildrenDimensions
					Portal.CurrentInstance.PostServerEvent(transactionUpdateChildren, ServerEventEnum.UpdateEvent, childDimensionId, currentItemId, Portal.CurrentInstance.User.ID, Long.MaxValue, "", "")
				Next

				transactionUpdateChildren.Execute()
			End Using
		End If
	End Sub

	''' <summary>
	''' Get all children of the identifier
	''' </summary>
	''' <param name="tool">HierarchicalTableTool</param>
	''' <param name="parentDimensionId">long, Dimension_ID (not Item_ID) of current identifier</param>
	''' <param name="allChildrenList">the dimensions collected so far, shared through the recursion; Nothing at the top</param>
	''' <returns>List(Of long), list of all child dimensions</returns>
	Private Shared Function GetAllChildren(ByRef tool As HierarchicalTableTool, ByRef parentDimensionId As Long, Optional allChildrenList As List(Of Long) = Nothing) As List(Of Long)
		' The walk is depth-first: each child is added before its own children are visited. With 1
		' -> {2,3} and 2 -> {4}, the result for 1 is 2, 4, 3.
		If allChildrenList Is Nothing Then allChildrenList = New List(Of Long)
		Dim children As Long() = tool.GetChildren(parentDimensionId)
		For Each childDimension As Long In children
			' Meeting a dimension twice means a cycle or a shared node; throwing here stops the
			' recursion from looping forever.
			If allChildrenList.Contains(childDimension) Then
				Throw New InvalidConstraintException("The hierarchy of business objects of type Identifier is invalid.")
			Else
				allChildrenList.Add(childDimension)
				GetAllChildren(tool, childDimension, allChildrenList)
			End If
		Next

		Return allChildrenList
	End Function

	''' <summary>
	''' Offers Dimension_Active as a property-change action, but only when the menu already has a
	''' propertychange entry.
	''' </summary>
	Public Shared Shadows Sub OnAddActionsMenu(sharedactions As BusinessObjects.SharedActions, ItemID As Long, boi As BusinessObjectInfo)
		If sharedactions.MenuItem.KeyExists("propertychange") Then
			Dim parentMenuitem As MenuItem = sharedactions.MenuItem.Item("propertychange")

			Dim pcais() As PropertyChangeActionInfo = {New PropertyChangeActionInfo("Dimension_Active", PropertyChangeActionInfo.ExpansionMode.None, False)}
			sharedactions.AddPropertyChangeActions(parentMenuitem, ItemID, boi, pcais)
		End If
	End Sub

	<CallableAction(CallableActionMode.OpenReadOnly)> _
	Public Sub CreateExpandedHierarchy()
		' Rebuilds the expanded hierarchy from all terpDimensions rows of this item's business
		' object in one transaction that commits on Execute.
		Using transactionCreateExpandedHierarchy As DBScript = Portal.CreateDBScript()
			transactionCreateExpandedHierarchy.AddBeginTransaction()
			transactionCreateExpandedHierarchy.AddCommitAllTransactionsOnExecute()

			Dim tbl As Table = GetTable("SELECT * FROM terpDimensions WHERE Dimension_BOID=(SELECT Item_ID FROM tbw2Items WHERE Item_GUID = '" & Me.BusinessObject.Guid.Replace("'", "''") & "')")
			Dim hierarchyTool As New HierarchicalTableTool(transactionCreateExpandedHierarchy.Portal, tbl, "Dimension_ID", "Dimension_Parent_Dimension_ID", "")
			hierarchyTool.CreateExpandedHierarchy(transactionCreateExpandedHierarchy)

			transactionCreateExpandedHierarchy.Execute()
		End Using
	End Sub
End Class
