' Drives copying a project. It adds runtime checkbox properties, restores their last values from
' user settings and hides options that do not fit the project kind. On copy, it writes the choices
' back to user settings and then duplicates the item. The base CopyItem copies the project and its
' related sets, which are described by three parallel arrays of property names, object GUIDs and
' filters. Service items, campaign templates and target accounts are copied afterwards in separate
' steps, once the new ID is known. Template copying maps each old selector ID to a ResolveID built
' from its new selector's GUID, so dependent rows queued in the same script can point at the new
' selectors.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos

Namespace Projects
Public Class CopyProjectWizard
    Inherits CopyWizardBase

    ''' <summary>
    ''' Set in OnLayout by comparing the item's BOID with the ID of a fixed GUID.
    ''' </summary>
    Private m_IsCampaignProject As Boolean = False

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()

        Me.Properties.Add("Runtime_CopyTasks", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
        Me.Properties.Add("Runtime_CopyPersonnels", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
        Me.Properties.Add("Runtime_CopyConditions", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
        Me.Properties.Add("Runtime_CopyProjectRelations", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
        Me.Properties.Add("Runtime_CopyCampaignAccounts", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
        Me.Properties.Add("Runtime_CopyCampaignTemplates", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
        Me.Properties.Add("Runtime_CopyServiceItems", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
        ' Each option takes the user's last saved choice if one exists, otherwise a default:
        ' checked for all of them except service items, which start unchecked.
        Me.CheckUserSetting("Runtime_CopyTasks")
        Me.CheckUserSetting("Runtime_CopyPersonnels")
        Me.CheckUserSetting("Runtime_CopyConditions")
        Me.CheckUserSetting("Runtime_CopyCampaignAccounts")
        Me.CheckUserSetting("Runtime_CopyCampaignTemplates")
        Me.CheckUserSetting("Runtime_CopyServiceItems", False)

        ' This option is neither restored from nor written to user settings, yet it is still
        ' passed to CopyItem through propertiesToCopy.
        Me.Properties("Runtime_CopyProjectRelations").Value = True 'always true in Projects
    End Sub

    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()

        'Prevent the Conditions option to be selected in campaign projects
        m_IsCampaignProject = CLng(Me.Properties("Runtime_Item_BOID").Value) = Portal.GetItemIDbyGUID("1423b7f1-1c49-4c93-be24-84dae6a0a1eb")
        ' Campaign projects lose the conditions option, and other projects lose both campaign
        ' options. Setting ManagedValue to False also overrides any value restored from settings,
        ' so OnCopyItem reads False for hidden options.
        If m_IsCampaignProject Then
            With Me.Properties("Runtime_CopyConditions")
                .ManagedValue = False
                .FindControl().Visible = False
            End With
        Else
            'Hide campaign specific options which don't apply
            With Me.Properties("Runtime_CopyCampaignAccounts")
                .ManagedValue = False
                .FindControl().Visible = False
            End With
            With Me.Properties("Runtime_CopyCampaignTemplates")
                .ManagedValue = False
                .FindControl().Visible = False
            End With
        End If
    End Sub

    Protected Overrides Sub OnCopyItem()
        ' The service and campaign flags are kept in locals because they are both saved to
        ' settings and used again after CopyItem.
        Dim OldProjectCode As String = CStr(Me.Properties("Runtime_Item_Code").Value)
        Dim CopyServiceItems As Boolean = Me.Properties("Runtime_CopyServiceItems").ValueAsBoolean
        Dim CopyCampaignTemplates As Boolean = Me.Properties("Runtime_CopyCampaignTemplates").ValueAsBoolean
        Dim CopyCampaignAccounts As Boolean = Me.Properties("Runtime_CopyCampaignAccounts").ValueAsBoolean

        UserSettings.SetValue("Runtime_CopyTasks", Me.Properties("Runtime_CopyTasks").ValueAsBoolean)
        UserSettings.SetValue("Runtime_CopyPersonnels", Me.Properties("Runtime_CopyPersonnels").ValueAsBoolean)
        UserSettings.SetValue("Runtime_CopyConditions", Me.Properties("Runtime_CopyConditions").ValueAsBoolean)
        UserSettings.SetValue("Runtime_CopyCampaignAccounts", CopyCampaignAccounts)
        UserSettings.SetValue("Runtime_CopyCampaignTemplates", CopyCampaignTemplates)
        UserSettings.SetValue("Runtime_CopyServiceItems", CopyServiceItems)
        ' Persists the choices so that CheckUserSetting restores them the next time the wizard is
        ' created.
        UserSettings.Write()

        Dim oldProjectId As Int64 = CLng(Me.Properties("Runtime_Item_ID").Value)

        ' The three arrays are aligned by index: entry i of propertiesToCopy, relatedItemBOIDs and
        ' relatedItemWhereClauses describes one related set.
        Dim propertiesToCopy() As String = New String() {"Runtime_CopyTasks", "Runtime_CopyPersonnels", "Runtime_CopyConditions", "Runtime_CopyProjectRelations"}
        Dim relatedItemBOIDs() As String = New String() {"217af197-ff0d-4838-a50a-bd0efa5b33ff", Nortavex.Business.Constants.Projects.Objects.ProjectMember.Guid, "863facc2-040a-488a-b519-cbbc36ca6a7d", Nortavex.Business.Constants.Common.Objects.AdditionalRelation.Guid}
        ' For old project 42, the fourth filter becomes (ItemAdditionalRelation_Item_ID=42 OR
        ' ItemAdditionalRelation_Related_Item_ID=42), which matches relations on either side; the
        ' second and third filters are the same.
        Dim relatedItemWhereClauses() As String = New String() {"ProjectTask_Project_ID=" & oldProjectId, "ProjectPersonnel_Project_ID=" & oldProjectId, "ProjectPersonnel_Project_ID=" & oldProjectId, "(ItemAdditionalRelation_Item_ID=" & oldProjectId & " OR ItemAdditionalRelation_Related_Item_ID=" & oldProjectId & ")"}
        Dim newProjectId As Int64

        'Copy the project object and points to the old project
        newProjectId = CopyItem("Project_Name", OldProjectCode, propertiesToCopy, relatedItemBOIDs, relatedItemWhereClauses)

        'Copy Service Items
        If CopyServiceItems Then Me.CopyServiceItems(Portal.CurrentInstance, oldProjectId, newProjectId)

        'Copy Templates
        If CopyCampaignTemplates Then Me.CopyTemplates(Portal.CurrentInstance, oldProjectId, newProjectId)

        'Copy Target Accounts
        If CopyCampaignAccounts Then Me.CopyTargetAccounts(Portal.CurrentInstance, oldProjectId, newProjectId)

    End Sub

    Protected Sub CopyServiceItems(ByVal p As Portal, ByVal oldProjectId As Int64, ByVal newProjectId As Int64)
        Dim serviceItemBoId As Int64 = p.GetItemIDbyGUID("ef31e8a4-6db7-451e-8420-3e5174455e31")
        ' Each old product's task is matched to a task of the new project with the same NodeOrder
        ' and Name. The left joins keep products that have no task or no matching new task.
        Dim dict As Table = p.GetTable("SELECT ProjectProduct_ID, tNewTasks.ProjectTask_ID " _
                    & "FROM terpProjectsProducts " _
                    & "LEFT JOIN terpProjectsTasks tOldTasks ON ProjectProduct_ProjectTask_ID = tOldTasks.ProjectTask_ID " _
                    & "LEFT JOIN terpProjectsTasks tNewTasks ON tNewTasks.ProjectTask_Project_ID = " & newProjectId & " AND tNewTasks.ProjectTask_NodeOrder = tOldTasks.ProjectTask_NodeOrder AND tNewTasks.ProjectTask_Name = tOldTasks.ProjectTask_Name " _
                    & "WHERE ProjectProduct_Project_ID = " & oldProjectId & " AND ProjectProduct_BOID = " & serviceItemBoId)
        ' With no service items, no script is created at all.
        If dict.RowCount = 0 Then Return

        ' All copies are queued in one transaction and written only when Execute runs after the
        ' loop.
        Using newDBScript As DBScript = p.CreateDBScript
            newDBScript.AddBeginTransaction()
            newDBScript.AddCommitAllTransactionsOnExecute()
            For i = 0 To dict.RowCount - 1
                Dim oldItem As BusinessItem = Nothing
                Try
                    oldItem = p.OpenItem(CLng(dict.GetValue(i, "ProjectProduct_ID")), serviceItemBoId)
                    Dim newItem As BusinessItem = p.CreateItem("ef31e8a4-6db7-451e-8420-3e5174455e31")
                    newItem.CopyFrom(oldItem)
                    newItem.Properties("ProjectProduct_Project_ID").Value = newProjectId
                    Dim newTaskId As Int64 = CLng(dict.GetValue(i, "ProjectTask_ID"))
                    ' A copy is skipped when exactly one of the new task ID and the old task ID is
                    ' nonzero. For example, old task 7 with no match (0) gives False Xor True =
                    ' True, so it is skipped. Both zero, or both nonzero, go through.
                    If (newTaskId <> 0) Xor (CLng(oldItem.Properties("ProjectProduct_ProjectTask_ID").Value) <> 0) Then
                        p.Trace.Log("Inconsisten project tasks assignments. The service item won't be copied", newItem)
                        ' The skipped copy is closed without being saved to the script.
                        newItem.Close()
                        Continue For
                    End If
                    newItem.Properties("ProjectProduct_ProjectTask_ID").Value = newTaskId
                    newItem.SaveAndCloseToDBScript(newDBScript)
                Finally
                    ' Runs on every path, including Continue For, so each opened source item is
                    ' closed.
                    If oldItem IsNot Nothing Then oldItem.Close()
                End Try
            Next
            newDBScript.Execute()
        End Using
    End Sub

    Protected Sub CopyTemplates(ByVal p As Portal, ByVal oldProjectId As Int64, ByVal newProjectId As Int64)
        ' t(0) holds the old project's selector assignments, while t(1) and t(2) hold the activity
        ' and document templates reached through those assignments.
        Dim t() As Table = LoadTemplatesData(p, oldProjectId)
        ' The other two queries join on the same assignment filter, so when t(0) is empty they are
        ' empty too.
        If (t(0).RowCount = 0) Then Return

        Dim oldSelectorIdtoNewSelectorIdMappings As New Dictionary(Of Long, ResolveID)
        Using dbs As DBScript = p.CreateDBScript
            dbs.AddBeginTransaction()
            dbs.AddCommitAllTransactionsOnExecute()

            ' The order matters. Selectors fill the ID map first, and the later steps look up old
            ' selector IDs through Item, which throws KeyNotFoundException for an unmapped ID.
            CopyTemplateSelectors(dbs, t(0), oldSelectorIdtoNewSelectorIdMappings)
            CopyTemplateSelectorItems(dbs, t(0), oldSelectorIdtoNewSelectorIdMappings, newProjectId)
            CopyActivityTemplates(dbs, t(1), oldSelectorIdtoNewSelectorIdMappings)
            CopyDocumentTemplates(dbs, t(2), oldSelectorIdtoNewSelectorIdMappings)
            dbs.Execute()
        End Using
    End Sub

    Private Function LoadTemplatesData(ByVal p As Portal, ByVal oldProjectId As Int64) As Table()
        Dim statements(2) As String
        statements(0) = "SELECT ActivityTemplateSelectorItem_ID, ActivityTemplateSelectorItem_ActivityTemplateSelector_ID " & vbCrLf &
                        "FROM terpActivityTemplatesSelectorsItems" & vbCrLf &
                        "WHERE ActivityTemplateSelectorItem_Item_ID = " & oldProjectId
        statements(1) = "SELECT ActivityTemplate_ID, ActivityTemplate_BOID FROM terpActivitiesTemplates" & vbCrLf &
                        "INNER JOIN terpActivityTemplatesSelectorsItems ON ActivityTemplateSelectorItem_ActivityTemplateSelector_ID=ActivityTemplate_ActivityTemplateSelector_ID" & vbCrLf &
                        "WHERE ActivityTemplateSelectorItem_Item_ID = " & oldProjectId
        statements(2) = "SELECT DocumentTemplate_ID, DocumentTemplate_BOID FROM terpDocumentsTemplates" & vbCrLf &
                        "INNER JOIN terpActivityTemplatesSelectorsItems ON ActivityTemplateSelectorItem_ActivityTemplateSelector_ID=DocumentTemplate_ActivityTemplateSelector_ID" & vbCrLf &
                        "WHERE ActivityTemplateSelectorItem_Item_ID = " & oldProjectId

        Return p.GetTables(statements)
    End Function

    Private Sub CopyTemplateSelectors(dbs As DBScript, t As Table, idMappings As Dictionary(Of Long, ResolveID))
        For i As Integer = 0 To t.RowCount - 1
            Dim oldItem As BusinessItem = Nothing
            Try
                ' Opens the selector itself, taken from the selector column, not the assignment
                ' row.
                oldItem = dbs.Portal.OpenItem(t.GetValueAsInt64(i, "ActivityTemplateSelectorItem_ActivityTemplateSelector_ID"))
                Dim newItem As BusinessItem = dbs.Portal.CreateItem(Nortavex.Business.Constants.Activities.Objects.TemplateSelector.Guid)
                newItem.CopyFrom(oldItem)
                ' Dictionary.Add throws ArgumentException if a selector ID is already mapped, so
                ' each selector must appear only once in t.
                idMappings.Add(oldItem.ID, New ResolveID(newItem.GUID))
                newItem.SaveAndCloseToDBScript(dbs)

            Finally
                ' Closes the source only if it was opened and is still open.
                If Not BusinessItem.IsNullOrClosed(oldItem) Then oldItem.Close()
            End Try
        Next
    End Sub

    Private Sub CopyTemplateSelectorItems(dbs As DBScript, t As Table, idMappings As Dictionary(Of Long, ResolveID), newProjectId As Long)
        For i As Integer = 0 To t.RowCount - 1
            Dim oldItem As BusinessItem = Nothing
            Try
                oldItem = dbs.Portal.OpenItem(t.GetValueAsInt64(i, "ActivityTemplateSelectorItem_ID"))
                Dim templateSelectorId As Long = t.GetValueAsInt64(i, "ActivityTemplateSelectorItem_ActivityTemplateSelector_ID")
                Dim newItem As BusinessItem = dbs.Portal.CreateItem(Nortavex.Business.Constants.Activities.Objects.TemplateSelectorAssignment.Guid)
                newItem.CopyFrom(oldItem)
                ' Stores the mapped ResolveID in place of the old numeric selector ID.
                newItem.Properties("ActivityTemplateSelectorItem_ActivityTemplateSelector_ID").Value = idMappings.Item(templateSelectorId)
                ' Attaches the copied assignment to the new project.
                newItem.Properties("ActivityTemplateSelectorItem_Item_ID").Value = newProjectId
                newItem.SaveAndCloseToDBScript(dbs)
            Finally
                If Not BusinessItem.IsNullOrClosed(oldItem) Then oldItem.Close()
            End Try
        Next
    End Sub

    Private Sub CopyActivityTemplates(dbs As DBScript, t As Table, idMappings As Dictionary(Of Long, ResolveID))
        For i As Integer = 0 To t.RowCount - 1
            Dim oldItem As BusinessItem = Nothing
            Try
                oldItem = dbs.Portal.OpenItem(t.GetValueAsInt64(i, "ActivityTemplate_ID"))
                Dim activityTemplateBoId As Int64 = t.GetValueAsInt64(i, "ActivityTemplate_BOID")
                ' The selector ID used for the lookup is read from the opened item, not from t.
                Dim templateSelectorId As Int64 = oldItem.Properties.Item("ActivityTemplate_ActivityTemplateSelector_ID").ValueAsInt64

                ' The BOID is converted back to a GUID, so the copy has the same business object
                ' type as the source row.
                Dim newItem As BusinessItem = dbs.Portal.CreateItem(dbs.Portal.GetItemGUIDbyID(activityTemplateBoId))
                newItem.CopyFrom(oldItem)
                newItem.Properties.Item("ActivityTemplate_ActivityTemplateSelector_ID").Value = idMappings.Item(templateSelectorId)
                newItem.SaveAndCloseToDBScript(dbs)
            Finally
                If Not BusinessItem.IsNullOrClosed(oldItem) Then oldItem.Close()
            End Try
        Next
    End Sub

    Private Sub CopyDocumentTemplates(dbs As DBScript, t As Table, idMappings As Dictionary(Of Long, ResolveID))
        For i As Integer = 0 To t.RowCount - 1
            Dim oldItem As BusinessItem = Nothing
            Try
                oldItem = dbs.Portal.OpenItem(t.GetValueAsInt64(i, "DocumentTemplate_ID"))
                Dim documentTemplateBoId As Int64 = t.GetValueAsInt64(i, "DocumentTemplate_BOID")
                ' Same lookup as for activity templates, using the DocumentTemplate selector
                ' column.
                Dim templateSelectorId As Int64 = oldItem.Properties.Item("DocumentTemplate_ActivityTemplateSelector_ID").ValueAsInt64

                Dim newItem As BusinessItem = dbs.Portal.CreateItem(dbs.Portal.GetItemGUIDbyID(documentTemplateBoId))
                newItem.CopyFrom(oldItem)
                newItem.Properties.Item("DocumentTemplate_ActivityTemplateSelector_ID").Value = idMappings.Item(templateSelectorId)
                newItem.SaveAndCloseToDBScript(dbs)
            Finally
                If Not BusinessItem.IsNullOrClosed(oldItem) Then oldItem.Close()
            End Try
        Next
    End Sub


    Protected Sub CopyTargetAccounts(ByVal p As Portal, ByVal oldProjectId As Int64, ByVal newProjectId As Int64)
        Dim targets As IEnumerable(Of Int64) = LoadTargetAccounts(p, oldProjectId)
        ' The target service is taken from the container at call time, and the copying itself
        ' happens inside CopyTargets.
        Dim campaignTargetService = Nortavex.ContainerFactory.GetItem(Of Nortavex.Business.CRM.Projects.CampaignTargetGeneration.ICampaignTargetService)()
        campaignTargetService.CopyTargets(newProjectId, targets, Nothing)
    End Sub

    Private Function LoadTargetAccounts(ByVal p As Portal, ByVal oldProjectId As Int64) As IEnumerable(Of Int64)
        Dim statement As String = "SELECT CampaignTarget_ID FROM terpCampaignTargets WHERE CampaignTarget_Project_ID = " & oldProjectId
        Dim dict As Table = p.GetTable(statement)
        ' An old project without targets yields an empty sequence, and CopyTargets is still called
        ' with it.
        If dict.RowCount = 0 Then Return Enumerable.Empty(Of Int64)()
        Dim targets As New List(Of Int64)
        For i As Integer = 0 To dict.RowCount - 1
            targets.Add(dict.GetValueAsInt64(i, "CampaignTarget_ID"))
        Next
        Return targets
    End Function

    ''' <summary>
    ''' Uses the saved boolean when the key exists, else Checked, which defaults to True.
    ''' </summary>
    Private Sub CheckUserSetting(ByVal PropName As String, Optional ByVal Checked As Boolean = True)
        If UserSettings.KeyExists(PropName) Then
            Me.Properties(PropName).Value = UserSettings.GetBoolean(PropName)
        Else
            Me.Properties(PropName).Value = Checked
        End If
    End Sub
End Class
End Namespace
