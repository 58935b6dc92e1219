' Manages a document type's form: it adds security actions to the security grid's toolbar,
' restricts the private dimension when a registry flag is set, and shows the serial-letter
' auto-detach option only for Word file types. Menu clicks first save an unsaved item, then either
' pass the key to SecuritySetting or create document link items for the objects the user picks,
' queued in one database script. Events from the relations and identifiers grids open linked
' items, translate their rows and add toolbar entries. CopyTemplate copies the type and its
' template document, including security settings and links, in one transaction.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports Nortavex.Business.CRM.Documents

Namespace Documents
Public Class DocumentType
  Inherits BusinessSuiteBase
  ''' <summary>
  ''' Reentrancy guard for OnPropertyChanged, so that setting the auto-detach value inside the
  ''' handler does not run the handler's logic a second time.
  ''' </summary>
  Private m_recursiv As Boolean = False

  ''' <summary>Called to refresh the layout of this control</summary>
  ''' <remarks>
  ''' Hide/show controls
  ''' Change control property
  ''' Sync control and business object properties
  ''' </remarks>
  Protected Overrides Sub OnLayout()
    MyBase.OnLayout()

    ' The controller puts its security actions on the TGSecurity grid. Whether they can edit
    ' depends on IsSecurityEditable, which is simply "not read-only".
    Dim controller As New Nortavex.Business.CRM.Documents.SecurityManageController(Portal)
    'We'll use a wrapper to add the buttons to the toolbar and to handle security setting actions
    controller.AddSecuritySettingsActionsToToolbar(CType(Host.Control("TGSecurity"), OblaTec.BW2Browser.Controls.TreeGrid), Menus, IsSecurityEditable)

    Try
      ' When this registry flag is on, the public dimension may not be used. The private dimension
      ' ID is forced off it, and the validation rule below keeps it from being chosen again.
      If Portal.RegistryEntry("526a8961-a6bf-4e3c-9995-62e7bf07e92d") Then
        'If the public dimension is set, reset it to the private value
        If CLng(Properties("DocumentType_Private_Dimension_ID").Value) = Portal.GetItemIDbyGUID("48302ece-4264-4684-8d90-49e6558b5be6") Then   'Dimension_Public
          ' Assigned through ManagedValue with a GUID string rather than the numeric ID compared
          ' above. The history entry tells the user why the value changed.
          Properties("DocumentType_Private_Dimension_ID").ManagedValue = "02a9ff71-9dc4-429b-a899-a9bb69e2b77e"  'Dimension_Private
          Host.AddHistoryEntry("DocumentType_Private_Dimension_ID", GetCaptionByKey("PublicSecurityNotAllowedInformation"), "msgbox1", 0, "", True)
        End If
        'Eliminate the public value from the possible values
        Properties("DocumentType_Private_Dimension_ID").UserValidationRuleSQL = "Dimension_ID <> " & Portal.GetItemIDbyGUID("48302ece-4264-4684-8d90-49e6558b5be6")  'Dimension_Public
      End If
    Catch ex As System.Exception
      Portal.Trace.Log(ex, Me)
    End Try

    ' A separate Try, so that a failure in the dimension logic above does not stop the auto-detach
    ' visibility update.
    Try
      With Properties("DocumentType_SerialLetter_AutoDetach")
        .FindControl.Visible = IsWordDocument()
      End With
    Catch ex As System.Exception
      Portal.Trace.Log(ex, Me)
    End Try

  End Sub

  Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As System.Windows.Forms.MouseButtons)
    ' Only left clicks run the custom handling; any other button goes straight to the base class.
    If button <> System.Windows.Forms.MouseButtons.Left Then
      MyBase.OnMenuItemClick(Key, button)
      Exit Sub
    End If

    ' Security actions ("Sec:" prefix) and link actions ("Create:" anywhere, any case) need a
    ' saved item with an ID. A new item is saved first, and the click stops if saving fails.
    If ID = 0 Then
      If ((Key.StartsWith("Sec:")) OrElse (Key.IndexOf("Create:", StringComparison.InvariantCultureIgnoreCase) >= 0)) Then
        Try
          Save()
        Catch ex As BusinessObjects.BW2DataException
          OnDataException(ex, Silent)
          Exit Sub
        Catch ex As System.Exception
          MsgBox(ex.Message)
          Exit Sub
        End Try
      End If
    End If

    ' HandleSecuritySettingActionClick returns False when the key is not a security action; only
    ' then is the link logic tried.
    If Not SecuritySetting.HandleSecuritySettingActionClick(Key, Me, IsSecurityEditable, "DocumentType_Private_Dimension_ID", False) Then
      'Link document to different objects
      If (Key.IndexOf("Create:", StringComparison.InvariantCultureIgnoreCase) >= 0) Then
        ' Stops if the item is read-only, or still has no ID after the save attempt above.
        If [ReadOnly] OrElse (ID = 0) Then
          Exit Sub
        End If
        Dim data As String = Nothing
        ' Both branches take the text after "Create:". For example, "Menu/Create:abc" has the
        ' marker at index 5 and gives "abc", and "Create:abc" has it at 0 and also gives "abc".
        If Key.IndexOf("Create:", StringComparison.InvariantCultureIgnoreCase) > 0 Then
          data = Key.Substring(Key.IndexOf("Create:", StringComparison.InvariantCultureIgnoreCase) + "Create:".Length)
        Else
          data = Key.Substring("Create:".Length)
        End If
        ' Only the last "/" segment of each toolbar item is compared. For example, "x/y/abc"
        ' compares as "abc".
        For Each item As String In AdditionalToolbarItems
          Dim parts = Split(item, "/")
          item = parts(parts.GetUpperBound(0))
          If data = item Then
            Dim types As String = "f5ce0de0-7980-4e72-9316-c838aae2f5a0"
            ' A key of the form "A>B" means business object A linked through link type B. Without
            ' ">", the default link type GUID set above is used. The comparison above used the
            ' whole text, so the toolbar item must contain the ">" too.
            Dim args = Split(data, ">")
            If args.Length = 2 Then
              types = args(1)
              item = args(0)
              data = args(0)
            End If
            Dim filter As String = String.Empty
            Dim relations As Long()
            Dim choice As MessageBoxButton
            ' Tags and personal tags are filtered by an identifier WHERE clause built from this
            ' item's UniqueId. Other types are filtered to exclude items already linked to this
            ' document; [{IDFIELD}] is left for BrowseMultiSelect to fill.
            If (data = Nortavex.Business.Constants.Common.Objects.Tag.Guid) OrElse (data = Nortavex.Business.Constants.Common.Objects.PersonalTag.Guid) Then
              filter = BusinessSuiteBase.GetIdentifierSqlWhere(data, {UniqueId}, "")
              relations = BrowseMultiSelect(data, filter, "", choice)
            Else
              relations = BrowseMultiSelect(data, " NOT EXISTS (SELECT DocumentLink_Item_ID FROM terpDocumentsLinks WHERE DocumentLink_Document_ID=" & ID & " AND DocumentLink_Item_ID = [{IDFIELD}]) ", "", choice)
            End If

            ' Stops if the user cancels or picks nothing.
            If choice <> MessageBoxButton.OK OrElse relations.Length <= 0 Then
              Exit Sub
            End If
            ' The current links are loaded so that the loop below skips items already linked. This
            ' matters most on the tag path, whose filter does not exclude them.
            Dim table As Tools.Table = GetTable("SELECT DocumentLink_Item_ID FROM terpDocumentsLinks WHERE DocumentLink_Document_ID=" & ID)
            Dim relationid As Long = Portal.GetItemIDbyGUID(types)
            Dim dbs = Portal.CreateDBScript
            ' Every new link item is queued in this one script and committed together when Execute
            ' runs.
            dbs.AddBeginTransaction()
            dbs.AddCommitAllTransactionsOnExecute()
            For Each relation As Long In relations
              If table.GetRowIndex(relation, 0) < 0 Then
                Dim relationitem As BusinessItem = CreateItem(relationid, Nothing)
                relationitem.Properties("DocumentLink_Document_ID").Value = ID
                relationitem.Properties("DocumentLink_Item_ID").Value = relation
                relationitem.SaveAndCloseToDBScript(dbs)
              End If
            Next
            dbs.Execute()
            Exit Sub
          End If
        Next item
      End If

      ' Keys that are not security actions and match no toolbar item fall through to the base
      ' class.
      MyBase.OnMenuItemClick(Key, button)
      Exit Sub
    End If
  End Sub

  Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)
    MyBase.OnControlEvent(sender, e)
    If (sender.Name = "TreeGridRelations") OrElse (sender.Name = "TGDocumentIdentifiers") Then
      If e.Name = "MenuItem.OpenItem" Then
        With CType(sender, OblaTec.BW2Browser.Controls.TreeGrid)
          For Each selectedId As Long In .GetSelectedIDs
            ' Grid rows are link records. The selected row ID is mapped through IDColumn to its
            ' row, and DocumentLink_Item_ID opens the linked item itself rather than the link.
            .OpenItem(CLng(.InnerTable.GetValue(.InnerTable.GetRowIndex(selectedId, .IDColumn), "DocumentLink_Item_ID")), Nothing, Nothing).Show()
          Next selectedId
        End With
        e.Handled = True
      ElseIf e.Name = "RefreshingData" Then
        ' Before the grid shows data, FullTranslate is given the linked item ID column along with
        ' the BOID and display-name column names.
        DirectCast(e, OblaTec.BW2Browser.Controls.TreeGrid.RefreshingData).Table.FullTranslate(Portal, "DocumentLink_Item_ID", "DocumentLink_Item_BOID", "Runtime_DisplayName", "Long")
      ElseIf e.Name = "MenuItemsRefreshed" Then
        If sender.Name = "TreeGridRelations" Then
          ' Each grid gets its own set of business object GUIDs for its extra toolbar entries.
          AddAdditionalToolbarItems(CType(sender, OblaTec.BW2Browser.Controls.TreeGrid), Activities.ActivityBase.AdditionalRelationsBOGuids, False)
        Else
          AddAdditionalToolbarItems(CType(sender, OblaTec.BW2Browser.Controls.TreeGrid), Activities.ActivityBase.IdentifiersBOGuids, False)
        End If
      End If
    End If
  End Sub

  Protected Overrides Sub OnPropertyChanged(ByVal sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, ByVal OldValue As Object)
    MyBase.OnPropertyChanged(sender, OldValue)
    ' The Finally resets the flag even when an exception escapes, so later changes are handled
    ' again.
    If Not m_recursiv Then
      m_recursiv = True
      Try
        If sender.Name = "DocumentType_Type" Then
          Try
            Dim isWordDoc As Boolean = IsWordDocument()
            ' Changing the file type overwrites auto-detach: it becomes True for Word types and
            ' False otherwise, whatever the user set before.
            Properties("DocumentType_SerialLetter_AutoDetach").Value = isWordDoc
            ' When there is no host form, only the stored value is updated.
            If Not Host Is Nothing Then
              Dim autoDetachControl As OblaTec.BW2Browser.Forms.Control = Properties("DocumentType_SerialLetter_AutoDetach").FindControl
              If Not autoDetachControl Is Nothing Then
                autoDetachControl.Visible = isWordDoc
              End If
            End If
          Catch ex As Exception
            Portal.Trace.Log(ex, Me)
          End Try
        End If
      Finally
        m_recursiv = False
      End Try
    End If
  End Sub


  Protected Overrides Sub OnSyncUIState(ByVal sender As BusinessProperty)
    ' A Nothing sender means a full sync. The security page is visible only while the private
    ' dimension ID equals the item with this GUID. Exceptions are swallowed so the base sync still
    ' runs.
    If sender Is Nothing OrElse sender.Name = "DocumentType_Private_Dimension_ID" Then
      Try
        Host.Control("TGSecurity").Page.Visible = CLng(Properties("DocumentType_Private_Dimension_ID").Value) = Portal.GetItemIDbyGUID("ce90a02a-ef4c-44e7-9876-62a9880d3f3a")
      Catch

      End Try
    End If

    MyBase.OnSyncUIState(sender)

    ' Set after the base sync, so the grid is enabled only while the item is not read-only.
    Host.Control("TGSecurity").Enabled = Not [ReadOnly]
  End Sub
  <CallableAction(CallableActionMode.None)>
  Public Sub CopyTemplate()
    ' The copy and its template document are queued in one script. The copy's name becomes the
    ' "CopyOf" caption, a space and the old name; for example, "Invoice" gets the caption
    ' prepended.
    Dim newdocuttype As BusinessItem = Nothing
    Dim document As BusinessItem = Nothing
    Dim newdocument As BusinessItem = Nothing
    Dim documentClosed As Boolean = False
    Try
      Dim dbs = Portal.CreateDBScript
      dbs.AddBeginTransaction()
      dbs.AddCommitAllTransactionsOnExecute()
      newdocuttype = CreateItemCopy()
      newdocuttype.Properties("Dimension_Name").Value = GetCaptionByKey("CopyOf") & " " & Properties("Dimension_Name").Value
      document = OpenItem(CLng(Properties("DocumentType_Template_Document_ID").Value), BusinessItem.OpenStyle.Normal)
      newdocument = document.CreateItemCopy
      newdocument.Properties("Document_Name").Value = GetCaptionByKey("CopyOf") & " " & newdocument.Properties("Document_Name").Value
      ' The copied document starts unlocked, owned by the current user, and is not marked as an
      ' attachment.
      newdocument.Properties("Document_Lock_User_ID").Value = Nothing
      newdocument.Properties("Document_Lock_Date").Value = Nothing
      newdocument.Properties("Document_Lock_Computer").Value = Nothing
      newdocument.Properties("Document_Personnel_ID").Value = Portal.User.ID
      newdocument.Properties("Document_IsAttachment").Value = Nothing
      newdocument.Properties("Document_AttachmentOf_Item_ID").Value = Nothing
      newdocument.SaveAndCloseToDBScript(dbs)
      document.Close()
      ' Records the close so the Finally block does not close the document again.
      documentClosed = True
      ' ResolveID refers to the new document through its UniqueId, because its numeric ID does not
      ' exist until the script runs.
      newdocuttype.Properties("DocumentType_Template_Document_ID").Value = New OblaTec.BW2Browser.BusinessObjects.ResolveID(newdocument.UniqueId)
      newdocuttype.SaveAndCloseToDBScript(dbs)
      ' Security settings and links are copied from this type to the new type, and from the
      ' original document to the new document.
      CopySecurityAndLinks(dbs, Me, newdocuttype.UniqueId)
      CopySecurityAndLinks(dbs, document, newdocument.UniqueId)
      dbs.Execute()

      OpenItem(newdocuttype.GUID, Nothing).Show()
    Catch ex As Exception
      ' Execute is the last database step, so any failure before it means the script is not
      ' executed.
      MsgBox("TemplateNotCopied")
      Portal.Trace.Log(ex, Me)
    Finally
      If Not newdocuttype Is Nothing Then
        newdocuttype = Nothing
      End If
      If Not document Is Nothing Then
        If Not documentClosed Then
          document.Close()
        End If
        document = Nothing
      End If
      If Not newdocument Is Nothing Then
        newdocument = Nothing
      End If
    End Try
  End Sub
  Private Sub CopySecurityAndLinks(ByVal dbs As Database.DBScript, ByVal biO As BusinessItem, ByVal biCId As Nortavex.ObjectModel.ItemUniqueId)
    ' Both queries are run through a single GetTables call. The first table holds the security
    ' rows, the second the linked item IDs.
    Dim states() As String = {"SELECT * FROM terpItemsSecuritySettings WHERE ItemSecuritySetting_Related_Item_ID=" & biO.ID,
                              "SELECT DocumentLink_Item_ID FROM terpDocumentsLinks WHERE DocumentLink_Document_ID=" & biO.ID}
    Dim tables() As Tools.Table = GetTables(states)
    ' One ResolveID is reused for every row, pointing at the copy that is not yet written.
    Dim resolvedId As Object = New OblaTec.BW2Browser.BusinessObjects.ResolveID(biCId)
    For i As Integer = 0 To tables(0).RowCount - 1
      Dim newIS As BusinessItem = CreateItem("7a5fe7cd-cbcc-4f81-b83a-47ecc2c21abc")
      For c As Integer = 0 To tables(0).Columns.Count - 1
        Dim c_name As String = tables(0).Columns.Column(c).Name
        ' Every column is copied except the row's own ID and BOID, and the related item is
        ' re-pointed to the copy.
        If c_name <> "ItemSecuritySetting_ID" AndAlso c_name <> "ItemSecuritySetting_BOID" Then
          If c_name = "ItemSecuritySetting_Related_Item_ID" Then
            newIS.Properties(c_name).Value = resolvedId
          Else
            newIS.Properties(c_name).Value = tables(0).GetValue(i, c_name)
          End If
        End If
      Next
      newIS.SaveAndCloseToDBScript(dbs)
    Next

    Dim manager = Nortavex.ContainerFactory.GetItem(Of Nortavex.Business.CRM.Documents.IDocumentService)(Nothing)
    For i As Integer = 0 To tables(1).RowCount - 1
      ' Each link from the original is recreated for the copy through the document service, queued
      ' in the same script.
      manager.CreateLink(dbs, CLng(tables(1).GetValue(i, "DocumentLink_Item_ID")), resolvedId)
    Next
  End Sub
  Private ReadOnly Property IsSecurityEditable As Boolean
    Get
      Return Not [ReadOnly]
    End Get
  End Property
  Private Function IsEditable() As Boolean
    Return (ID <> 0)
  End Function

  ''' <summary>
  ''' True only when Word is installed and DocumentType_Type is .dot, .doc, .dotx or .docx, in any
  ''' case. For example, ".DOCX" gives True, and "docx" without the dot gives False. Any exception
  ''' is logged and the result is False.
  ''' </summary>
  Private Function IsWordDocument() As Boolean

    Try
      If Tools.OfficeIntegration.Word.Application.WordInstalled Then
        Dim fileExtension As String = Properties("DocumentType_Type").Value
        If fileExtension <> "" Then
          If String.Compare(fileExtension, ".dot", True) = 0 OrElse String.Compare(fileExtension, ".doc", True) = 0 OrElse String.Compare(fileExtension, ".dotx", True) = 0 OrElse String.Compare(fileExtension, ".docx", True) = 0 Then
            Return True
          End If
        End If
      End If
    Catch ex As Exception
      Portal.Trace.Log(ex, Me)
    End Try

    Return False
  End Function
End Class
End Namespace
