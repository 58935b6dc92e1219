' Business item that groups activity and document templates for one selected business object. That
' selection decides which template page is visible and which new-item entries the grids offer, and
' it is locked once the selector is saved. A transient related-item ID makes the first save also
' store an assignment linking the selector to that item. CreateCopy duplicates the selector and
' each of its templates into one database script. The copies refer to the new selector through
' ResolveID, so everything is written together when the script executes.
Imports System.Collections.Generic
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.BW2Client.Extensions.Grid
Imports Nortavex.Business
Imports Nortavex.Business.Constants
Imports Nortavex.Workflows

Namespace Activities
	Public Class TemplateSelector
		Inherits BusinessSuiteBase
		Implements ITemplateSelector

		Private Const TemplatesTreeGridName As String = "TGTemplates"
		Private Const DocumentTemplatesTreeGridName As String = "TGDocumentTemplates"
        ''' <summary>
        ''' Maps container page names to business object groups; a page is shown when the selected
        ''' business object ID is in its group's MemberIds.
        ''' </summary>
        Private ReadOnly templateGroups As IDictionary(Of String, Nortavex.Business.Constants.BusinessObjectGroupInfo) = New Dictionary(Of String, Nortavex.Business.Constants.BusinessObjectGroupInfo) From {
			{"ActivityPage", Nortavex.Business.Constants.Activities.Groups.ActivityTemplates},
			{"DocumentPage", Nortavex.Business.Constants.Activities.Groups.DocumentTemplates}
		}

		Protected Overrides Sub OnCreate()
			MyBase.OnCreate()
			' Transient related-item ID, defaulting to 0; a non-zero value makes the first save
			' create an assignment.
			Properties.Add("Runtime_RelatedItem_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
		End Sub
		''' <summary>
		''' Re-applying read-only state after every save locks the business object field once ID
		''' becomes non-zero.
		''' </summary>
		Private Sub OnAfterSave(item As BusinessItem) Handles MyBase.AfterSave
			SetReadOnly()
		End Sub

		Protected Overrides Sub OnControlEvent(sender As OblaTec.BW2Browser.Forms.Control, e As ControlEventArg)
			MyBase.OnControlEvent(sender, e)

			If sender.Name = TemplatesTreeGridName OrElse sender.Name = DocumentTemplatesTreeGridName Then
				If TypeOf e Is TreeGrid.QueryHideNewItemMember Then
					With DirectCast(e, TreeGrid.QueryHideNewItemMember)
						' A new-item entry in either template grid is hidden unless its business
						' object resolves to the selected business object's ID; matching entries
						' get the default handling.
						Dim templateSelectorId As Long = Portal.GetItemIDbyGUID(.BusinessObjectInfo.GUID)

						If templateSelectorId <> CLng(Properties("ActivityTemplateSelector_BusinessObject_ID").Value) Then
							.Handled = True
							.Show = False
						End If
					End With
				End If
			End If
		End Sub

		Protected Overrides Sub OnLayout()
			MyBase.OnLayout()

			' Each grid gets a set-default action bound to the property marking its templates as
			' default.
			SetDefaultItemExtensions.AddSetDefaultItemAction(
				DirectCast(Host.Control(TemplatesTreeGridName), TreeGrid),
				New SetDefaultItemInfo("ActivityTemplate_IsDefault"))

			SetDefaultItemExtensions.AddSetDefaultItemAction(
				DirectCast(Host.Control(DocumentTemplatesTreeGridName), TreeGrid),
				New SetDefaultItemInfo("DocumentTemplate_IsDefault"))
		End Sub

		Protected Overrides Sub OnLayoutComplete()
			MyBase.OnLayoutComplete()

			RefreshTemplateContainerVisisble()

            ' Grids are captured only after layout completes; until then
            ' RefreshTemplateGridToolbars does nothing.
            treeGrids = New List(Of TreeGrid) From {
				DirectCast(Host.Control(TemplatesTreeGridName), TreeGrid),
				DirectCast(Host.Control(DocumentTemplatesTreeGridName), TreeGrid)
			}
		End Sub
		Protected Overrides Sub OnPropertyChanged(sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, OldValue As Object)
			MyBase.OnPropertyChanged(sender, OldValue)

			' Clearing the field triggers no refresh, so the pages keep their previous visibility.
			If sender.Name = "ActivityTemplateSelector_BusinessObject_ID" AndAlso Not (sender.IsEmpty) Then
				RefreshTemplateContainerVisisble()

				RefreshTemplateGridToolbars()
			End If
		End Sub
		Protected Overrides Sub SetReadOnly()
			MyBase.SetReadOnly()

			If Not [ReadOnly] Then
				' The business object can be changed only while the selector is unsaved; this is
				' skipped when the whole item is already read-only.
				Properties("ActivityTemplateSelector_BusinessObject_ID").ReadOnly = (ID <> 0)
			End If
		End Sub

        Protected Overrides Sub OnSaveInternal(dbs As DBScript, propertyResolver As Hashtable)
            MyBase.OnSaveInternal(dbs, propertyResolver)

            ' Runs only on the first save with a related item set; the assignment refers to this
            ' still-unstored selector by its UniqueId and is saved into the same script.
            If ID = 0 AndAlso CLng(Properties("Runtime_RelatedItem_ID").Value) <> 0 Then
                Dim templateSelectorAssignment As BusinessItem = CreateItem(Nortavex.Business.Constants.Activities.Objects.TemplateSelectorAssignment.Guid, False)
                templateSelectorAssignment.Properties("ActivityTemplateSelectorItem_ActivityTemplateSelector_ID").Value = New OblaTec.BW2Browser.BusinessObjects.ResolveID(UniqueId, True)
                templateSelectorAssignment.Properties("ActivityTemplateSelectorItem_Item_ID").Value = Properties("Runtime_RelatedItem_ID").Value
                templateSelectorAssignment.SaveAndCloseToDBScript(dbs, False)
            End If
        End Sub

		Public Overloads Function CreateCopy(relatedItemId As Long) As BusinessItem Implements ITemplateSelector.CreateCopy
			Dim result As BusinessItem
			' Own script wraps the whole copy in one transaction committed on execute; nothing is
			' written before Execute.
			Using dbs As DBScript = Portal.CreateDBScript
				dbs.AddBeginTransaction()
				dbs.AddCommitAllTransactionsOnExecute()
				result = CreateCopy(dbs, relatedItemId)
				dbs.Execute()
			End Using
			Return result
		End Function

		Public Overloads Function CreateCopy(dbs As OblaTec.BW2Browser.Database.DBScript,
			Optional relatedItemId As Long = 0) As OblaTec.BW2Browser.BusinessObjects.BusinessItem Implements ITemplateSelector.CreateCopy
			' The copy is queued into the caller's script; a non-zero relatedItemId sets the
			' runtime field, which on a new selector's save also queues an assignment.
			Dim dstSelector As BusinessItem = Me.CreateItemCopy()
			If relatedItemId <> 0 Then dstSelector.Properties("Runtime_RelatedItem_ID").Value = relatedItemId
			dstSelector.SaveAndCloseToDBScript(dbs)

			' One result set holds the template IDs from both tables for this source selector; for
			' example, 2 activity templates and 1 document template give 3 rows.
			Dim sqlCommand = String.Format($"SELECT ActivityTemplate_ID AS Template_ID
FROM terpActivitiesTemplates
WHERE
ActivityTemplate_ActivityTemplateSelector_ID = {ID}

UNION ALL

SELECT DocumentTemplate_ID As Template_ID
FROM terpDocumentsTemplates
WHERE DocumentTemplate_ActivityTemplateSelector_ID = {ID}")

			Dim templateTable As Table = Portal.GetTable(sqlCommand)
			Dim srcTemplate As BusinessItem
			' Each source template is opened, copied and closed; Finally closes it even when
			' copying fails, and the exception then leaves the loop.
			For x As Integer = 0 To templateTable.RowCount - 1
				Try
					srcTemplate = Portal.OpenItem(CLng(templateTable.GetValue(x, "Template_ID")), BusinessItem.OpenStyle.Normal, Nothing)

					Dim dstTemplate = srcTemplate.CreateItemCopy()
					' Rows whose copy has the activity selector property are treated as activity
					' templates and all others as document templates; either way the link targets
					' the new selector queued earlier in this script.
					If dstTemplate.Properties.Exists("ActivityTemplate_ActivityTemplateSelector_ID") = True Then
						dstTemplate.Properties("ActivityTemplate_ActivityTemplateSelector_ID").Value = New OblaTec.BW2Browser.BusinessObjects.ResolveID(dstSelector.UniqueId)
					Else
						dstTemplate.Properties("DocumentTemplate_ActivityTemplateSelector_ID").Value = New OblaTec.BW2Browser.BusinessObjects.ResolveID(dstSelector.UniqueId)
					End If
					dstTemplate.SaveAndCloseToDBScript(dbs)
				Finally
					If Not BusinessItem.IsNullOrClosed(srcTemplate) Then
						srcTemplate.Close()
					End If

				End Try
			Next

			' The selector is saved and closed into the script; its data exists in the database
			' only after the script executes.
			Return dstSelector
		End Function

        Private Sub RefreshTemplateContainerVisisble()
            ' With no host or no container, nothing changes.
            Dim containerTemplates As OblaTec.BW2Browser.Forms.Container = Host?.Container("ContainerTemplates")
            If containerTemplates IsNot Nothing Then
                Dim selectedObjectId As Long = Properties("ActivityTemplateSelector_BusinessObject_ID").ValueAsInt64
                containerTemplates.Visible = (selectedObjectId <> 0)

                If containerTemplates.Visible Then
                    ' Matching pages are shown first, then non-matching ones are hidden. For
                    ' example, an ID only in ActivityTemplates shows ActivityPage and hides
                    ' DocumentPage; an ID in no group leaves the pages as they were while the
                    ' container is visible.
                    For Each templateGroupName In templateGroups.Keys
                        If templateGroups(templateGroupName).MemberIds.Contains(selectedObjectId) Then
                            containerTemplates.Pages(templateGroupName).Visible = True
                        End If
                    Next

                    For Each templateGroupName In templateGroups.Keys
                        If Not templateGroups(templateGroupName).MemberIds.Contains(selectedObjectId) Then
                            containerTemplates.Pages(templateGroupName).Visible = False
                        End If
                    Next
                End If
            End If
        End Sub

        Private Sub RefreshTemplateGridToolbars()
            If treeGrids IsNot Nothing Then
                For Each grid As TreeGrid In treeGrids
                    ' Only grids on visible pages have their menu cleared and data reloaded.
                    If grid.Page.Visible Then
                        grid.MenuItem.Clear()
                        grid.RefreshData()
                    End If
                Next

                ' Setting ReadOnly to its opposite and back leaves the value unchanged while
                ' running the property setter twice.
                [ReadOnly] = Not [ReadOnly]
                [ReadOnly] = Not [ReadOnly]
            End If
        End Sub

        ''' <summary>
        ''' Filled in OnLayoutComplete; Nothing before that.
        ''' </summary>
        Private treeGrids As ICollection(Of TreeGrid) = Nothing
    End Class
End Namespace
