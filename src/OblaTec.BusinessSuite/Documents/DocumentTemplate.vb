' Lets a user edit a document's item security settings in the "TGSecurity" tree grid, and supplies
' a shared helper that adds security entries. A list of ItemSecuritySetting objects passed in
' through OnSetObject is copied into the grid's table on the first RefreshingData event only, so
' it must arrive before that first refresh. Cell edits go through Runtime_ properties that act as
' editors and are written back to the cached table. OnGetObject turns the table rows back into a
' list. HandleSecuritySettingActionClick handles "Sec:" actions, either as rows in the grid or as
' records in one transactional database script. DocumentTemplate adds nothing to DocumentBase.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Tools
Imports Nortavex
Imports OblaTec.BW2Browser.Forms
Imports Nortavex.BW2Client
Imports Nortavex.BW2Client.Extensions
Imports OblaTec.BW2Browser.Security
Imports Nortavex.Utils

Namespace Documents
Public Class SecuritySetting
    Inherits BusinessSuiteBase

    Private m_cellSecurity As Int32 = -1

    ''' <summary>
    ''' Cached grid table, built once on the first RefreshingData event and reused afterwards;
    ''' OnGetObject reads its rows back out.
    ''' </summary>
    Private m_table As OblaTec.BW2Browser.Tools.Table
    ''' <summary>
    ''' Settings handed in through OnSetObject; they are read only while m_table is still being
    ''' built, so later changes to this list do not reach the grid.
    ''' </summary>
    Dim securitySettings As New List(Of Nortavex.Business.CRM.Documents.ItemSecuritySetting)
    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        ' Required dimension that chooses the security mode; OnSyncUIState enables the security
        ' page only for one specific dimension, and OnMenuItemClick clears the rows when the value
        ' has changed to anything other than custom.
        With Properties.Add("Runtime_Private_Dimension_ID", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
            .BrowseGUID = "2eef78da-605a-4e5a-b8cd-79aa0adc52bf"
            .Value = "02a9ff71-9dc4-429b-a899-a9bb69e2b77e"
            .RequiresValue = True
            ' When the registry flag is set, a SQL rule on the property excludes one specific
            ' dimension from the values it accepts.
            If Portal.RegistryEntry("526a8961-a6bf-4e3c-9995-62e7bf07e92d") Then
                .UserValidationRuleSQL = "Dimension_ID <> " & Portal.GetItemIDbyGUID("48302ece-4264-4684-8d90-49e6558b5be6")
            End If
        End With
        ' These two properties serve as cell editors: a grid column such as
        ' ItemSecuritySetting_CanWrite maps to Runtime_CanWrite by prefix replacement in
        ' OnControlEvent.
        Properties.Add("Runtime_CanWrite", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
        Properties.Add("Runtime_CanDelete", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
        Menus.Add("ApplySecuritySettings", "ApplySecuritySettings", "disk", "")

    End Sub
    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()
        ' The controller puts the security actions into Menus for the grid; clicks on them go
        ' through OnMenuItemClick.
        Dim securityManageController = New Nortavex.Business.CRM.Documents.SecurityManageController(Portal)
        securityManageController.AddSecuritySettingsActionsToToolbar(CType(Host.Control("TGSecurity"), OblaTec.BW2Browser.Controls.TreeGrid), Menus, True)

    End Sub
    Protected Overrides Sub OnFillToolBar()
        MyBase.OnFillToolBar()
        Host.ToolBar.Add(Menus("ApplySecuritySettings"), True)
    End Sub
    Protected Overrides Sub OnPropertyChanged(sender As BW2Browser.BusinessObjects.BusinessProperty, OldValue As Object)
        MyBase.OnPropertyChanged(sender, OldValue)
        If sender.Name = "Runtime_Private_Dimension_ID" Then
            ' If public security is prohibited by the registry constant and the user picks the
            ' public dimension, the value is switched to the custom dimension.
            If Nortavex.Business.Constants.DocumentManagement.Registry.ProhibitPublicSecurity.Value = True _
                AndAlso CLng(sender.Value) = Nortavex.Business.Constants.DocumentManagement.Dimensions.DocumentSecurityPublic.Id Then
                sender.Value = Nortavex.Business.Constants.DocumentManagement.Dimensions.DocumentSecurityCustom.Id
            End If
        End If
    End Sub

    Protected Overrides Sub OnSyncUIState(reason As BW2Browser.BusinessObjects.BusinessProperty)
        MyBase.OnSyncUIState(reason)
        ' Runs on a full sync, when reason is Nothing, or when the dimension property changes.
        If reason Is Nothing OrElse reason.Name = "Runtime_Private_Dimension_ID" Then
            ' synchronize the custom-controls
            Try
                ' disable controls
                Dim page As OblaTec.BW2Browser.Forms.Page = Host.Container("ContainerRelations").Pages("pageSecurity")
                ' Controls on the security page are enabled only when the dimension equals one
                ' specific item; any exception, such as a missing page or a non-numeric value,
                ' leaves the controls as they were.
                Dim bEnable As Boolean = CType(Properties("Runtime_Private_Dimension_ID").Value, Int64) = Portal.GetItemIDbyGUID("ce90a02a-ef4c-44e7-9876-62a9880d3f3a")
                For i As Int32 = 0 To page.Controls.Count - 1
                    page.Controls(i).Enabled = bEnable
                Next
            Catch
                'nothing to do
            End Try
        End If
    End Sub


    Protected Overrides Sub OnMenuItemClick(Key As String, button As System.Windows.Forms.MouseButtons)
        If Key = "ApplySecuritySettings" Then
            ' A changed dimension other than custom drops every grid row, so OnGetObject then
            ' returns an empty list.
            If Properties("Runtime_Private_Dimension_ID").HasChanged AndAlso Properties("Runtime_Private_Dimension_ID").ValueAsInt64 <> Nortavex.Business.Constants.DocumentManagement.Dimensions.DocumentSecurityCustom.Id Then
                CType(Host.Control("TGSecurity"), OblaTec.BW2Browser.Controls.TreeGrid).InnerTable.DeleteAllRows()
            End If

            ' Closes the dialog with Ok; the caller can then read the result through
            ' OnGetObject("ItemSecuritySettings").
            DialogResult = BusinessItem.BW2DialogResult.Ok
            Exit Sub
        ElseIf HandleSecuritySettingActionClick(Key, Me, True, "", True, False) Then
            Exit Sub
        End If

        MyBase.OnMenuItemClick(Key, button)
    End Sub

    Protected Overrides Sub OnControlEvent(sender As Forms.Control, e As Forms.ControlEventArg)
        If sender.Name = "TGSecurity" Then
            Dim tg As OblaTec.BW2Browser.Controls.TreeGrid = sender

            If e.Name = "MenuItem.DeleteItem" Then
                ' Removes the current row from the local table and redraws the grid from local
                ' data.
                tg.InnerTable.DeleteRow(tg.InnerTable.CurrentRowIndex)
                tg.RefreshDataLocal()
                e.Handled = True
            ElseIf e.Name = "RefreshingData" Then
                ' The table is built only on the first refresh; on later refreshes the event's
                ' table is left untouched, so rows edited locally are not replaced.
                If m_table Is Nothing Then
                    m_table = GetSecurityTable(CType(e, OblaTec.BW2Browser.Controls.TreeGrid.RefreshingData).Table)
                    If securitySettings.Count > 0 Then
                        ' All rows are added in one call and then filled by index; every row gets
                        ' the same document-security object id in ItemSecuritySetting_BOID.
                        m_table.Rows.Add(securitySettings.Count)
                        For i As Integer = 0 To securitySettings.Count - 1
                            m_table.SetValue(i, "ItemSecuritySetting_BOID", Nortavex.Business.Constants.DocumentManagement.Objects.DocumentSecurity.Id)
                            m_table.SetValue(i, "ItemSecuritySetting_Item_ID", securitySettings(i).ItemId)
                            m_table.SetValue(i, "ItemSecuritySetting_Item_BOID", securitySettings(i).ItemBOID)
                            m_table.SetValue(i, "ItemSecuritySetting_Type_Dimension_ID", securitySettings(i).TypeId)
                            m_table.SetValue(i, "ItemSecuritySetting_CanWrite", securitySettings(i).CanWrite)
                            m_table.SetValue(i, "ItemSecuritySetting_CanDelete", securitySettings(i).CanDelete)
                        Next
                    End If
                    ' Hands the filled table back to the grid through the event.
                    CType(e, OblaTec.BW2Browser.Controls.TreeGrid.RefreshingData).Table = m_table
                End If
            ElseIf e.Name = "MenuItemsRefreshed" Then
                Try
                    ' Sets the delete tooltip text; a missing menu item or caption is ignored.
                    sender.MenuItem("DeleteItem").CurrentToolTipText = GetCaptionByKey("DeleteSecurityItem")
                Catch
                    'nothing to do
                End Try
            ElseIf TypeOf e Is OblaTec.BW2Browser.Controls.TreeGrid.BeforeEditCell Then
                Dim e2 As OblaTec.BW2Browser.Controls.TreeGrid.BeforeEditCell = e
                Dim sColName As String = tg.InnerTable.Columns.Column(e2.ColumnIndex).Name
                ' For example, column ItemSecuritySetting_CanDelete maps to Runtime_CanDelete; the
                ' cell value is loaded into that property, which becomes the editor. Columns with
                ' no matching property keep the grid's default editing.
                If Properties.Exists(Replace(sColName, "ItemSecuritySetting_", "Runtime_")) Then
                    Properties(Replace(sColName, "ItemSecuritySetting_", "Runtime_")).Value = tg.InnerTable.GetValue(e2.RowIndex, e2.ColumnIndex)
                    e2.EditProperty = Properties(Replace(sColName, "ItemSecuritySetting_", "Runtime_"))
                    e2.Handled = True
                End If
            ElseIf TypeOf e Is OblaTec.BW2Browser.Controls.TreeGrid.BeforeStopEdit Then
                Dim e2 As OblaTec.BW2Browser.Controls.TreeGrid.BeforeStopEdit = e
                Dim sColName As String = tg.InnerTable.Columns.Column(e2.ColumnIndex).Name
                ' Writes the editor property's value back into the same cell and detaches the
                ' editor.
                If Properties.Exists(Replace(sColName, "ItemSecuritySetting_", "Runtime_")) Then
                    Dim oValue = Properties(Replace(sColName, "ItemSecuritySetting_", "Runtime_")).Value
                    Dim oOldValue = tg.InnerTable.GetValue(e2.RowIndex, e2.ColumnIndex)
                    tg.InnerTable.SetValue(e2.RowIndex, e2.ColumnIndex, oValue)
                    e2.EditProperty = Nothing
                    e2.Handled = True
                End If
            End If
        End If
        ' The base handler always runs, even when a branch above set Handled.
        MyBase.OnControlEvent(sender, e)
    End Sub

    Private Function GetSecurityTable(table As Table) As Table
        ' Columns are set up from the security item's definition only when the table has none; a
        ' table that already has columns is returned unchanged.
        If table.Columns.Count = 0 Then
            PublicObjects.VirtualItem.SetupTable(Portal, table, Portal.GetItemIDbyGUID("7a5fe7cd-cbcc-4f81-b83a-47ecc2c21abc"))
        End If
        Return table
    End Function

    Protected Overrides Sub OnSetObject(key As String, obj As Object)
        MyBase.OnSetObject(key, obj)
        If key = "ItemSecuritySettings" Then
            ' Stores the list passed in; it is read only when the grid table is first built.
            securitySettings = CType(obj, List(Of Nortavex.Business.CRM.Documents.ItemSecuritySetting))
        End If
    End Sub
    Protected Overrides Function OnGetObject(key As String) As Object
        If key = "ItemSecuritySettings" Then
            ' Each table row becomes a new ItemSecuritySetting; ItemSecuritySetting_BOID is not
            ' carried back. Any other key falls through to the base.
            Return (From row As ITableRow In DataTableProviderHelper.GetTableRows(m_table) Select New Nortavex.Business.CRM.Documents.ItemSecuritySetting With
                {
                .ItemId = row.AsInt64("ItemSecuritySetting_Item_ID"),
                .ItemBOID = row.AsInt64("ItemSecuritySetting_Item_BOID"),
                .TypeId = row.AsInt64("ItemSecuritySetting_Type_Dimension_ID"),
                .CanWrite = row.AsBoolean("ItemSecuritySetting_CanWrite"),
                .CanDelete = row.AsBoolean("ItemSecuritySetting_CanDelete")
                }).ToList
        End If
        Return MyBase.OnGetObject(key)
    End Function
    ''' <summary>
    ''' Returns True when the action is handled, including when there is nothing to add. Returns
    ''' False when security is not editable, the key does not start with "Sec:", or the item is
    ''' read-only.
    ''' </summary>
    Public Shared Function HandleSecuritySettingActionClick(ActionKey As String, BItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem, IsSecurityEditable As Boolean, SecurityPropertyName As String, InvokeAsVirtual As Boolean, Optional CreateDocumentLinks As Boolean = False) As Boolean
        If IsSecurityEditable AndAlso ActionKey.StartsWith("Sec:") Then
            If BItem.ReadOnly Then
                Return False
            End If
            ' The text after "Sec:" is the security dimension id, e.g. "Sec:42" gives 42; a
            ' non-numeric suffix makes the conversion throw.
            Dim securityDimensionId = CType(ActionKey.Substring(4), Int64)

            Dim securityManageController = New Nortavex.Business.CRM.Documents.SecurityManageController(BItem.Portal)
            Dim newSecurityValues As Int64() = securityManageController.GetNewSecurityValues(securityDimensionId, BItem.ID, BItem)
            ' An empty result from the controller means nothing to add, but the action still
            ' counts as handled.
            If newSecurityValues.IsEmpty Then
                Return True
            End If
            ' A pending change to the named security property is saved before any new security
            ' records are created.
            If SecurityPropertyName <> "" Then
                If BItem.Properties.Exists(SecurityPropertyName) Then
                    If BItem.Properties(SecurityPropertyName).HasChanged Then
                        BItem.Save()
                    End If
                End If
            End If
            Dim dbScript As Database.DBScript = Nothing
            ' In database mode, one script holds a transaction that commits when the script runs,
            ' so link creation and all new security records are applied together in one call to
            ' Execute.
            If InvokeAsVirtual = False Then
                dbScript = BItem.Portal.CreateDBScript()
                dbScript.AddBeginTransaction()
                dbScript.AddCommitAllTransactionsOnExecute()
            End If
            ' create document links
            If CreateDocumentLinks AndAlso securityDimensionId = BItem.Portal.GetItemIDbyGUID("c7de28a0-c4f1-4e80-8b91-a64df4cb228f") Then
                ' a) get assigned projects
                Dim oTable = BItem.Portal.GetTableNoCacheUpdate(BItem.ReplaceSQL("SELECT DISTINCT Project_ID, Project_BOID FROM terpDocumentsLinks INNER JOIN terpProjects ON Project_ID=DocumentLink_Item_ID WHERE DocumentLink_Document_ID=" & BItem.ID & " AND Project_BOID IN ([{GetBusinessObjectMemberIDs(37fb636f-8d25-44f6-ac07-ca80c335963e)}])"))
                ' b) create document links if necessary
                Dim documentService = ContainerFactory.GetItem(Of Nortavex.Business.CRM.Documents.IDocumentService)()
                ' For this one dimension, each new value is treated as a project id, and a link is
                ' created only when the project is not already among the document's linked
                ' projects.
                For Each ProjectId As Int64 In newSecurityValues
                    ' do only create new links
                    If oTable.GetRowIndex(ProjectId) < 0 Then
                        documentService.CreateLink(dbScript, ProjectId, BItem.ID)
                    End If
                Next
            End If

            ' refresh table in metadata tab
            For Each dimId As Int64 In newSecurityValues
                ' Each new id becomes one security item that points at this item, the target id
                ' with its BOID, and the chosen dimension.
                Dim m_newSecurityItem = BItem.CreateItem("7a5fe7cd-cbcc-4f81-b83a-47ecc2c21abc", False)
                m_newSecurityItem.Properties("ItemSecuritySetting_Related_Item_ID").Value = BItem.ID
                m_newSecurityItem.Properties("ItemSecuritySetting_Item_BOID").Value = BItem.Portal.GetItemBOID(dimId)
                m_newSecurityItem.Properties("ItemSecuritySetting_Item_ID").Value = dimId
                m_newSecurityItem.Properties("ItemSecuritySetting_Type_Dimension_ID").Value = securityDimensionId
                If InvokeAsVirtual = True Then
                    ' Virtual mode appends the item to the grid as a new row and closes it;
                    ' otherwise the save is queued into the script.
                    OblaTec.BW2Browser.PublicObjects.VirtualItem.SaveToTable(m_newSecurityItem, CType(BItem.Host.Control("TGSecurity"), OblaTec.BW2Browser.Controls.TreeGrid), -1)
                    m_newSecurityItem.Close()
                Else
                    m_newSecurityItem.SaveAndCloseToDBScript(dbScript, False)
                End If
            Next
            If InvokeAsVirtual = False Then
                ' Runs the queued links and security records and commits the transaction.
                dbScript.Execute()
            End If
            Return True
        End If
        Return False
    End Function


    Public Overrides Function IsDeletedToRecycleBin() As Boolean
        ' Reflects the current Document_RecycleBin flag, while WasDeletedToRecycleBin reads its
        ' original value.
        Return Properties("Document_RecycleBin").ValueAsBoolean
    End Function
    Public Overrides Function WasDeletedToRecycleBin() As Boolean
        Return CBool(Properties("Document_RecycleBin").OriginalValue)
    End Function
End Class

Public Class DocumentTemplate
    Inherits DocumentBase
End Class
End Namespace
