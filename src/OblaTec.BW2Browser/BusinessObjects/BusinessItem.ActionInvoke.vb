' Handles menu actions for business items and shows an item's form. The shared
' OnSharedActionInvoke branches on the action key. Its branches copy identifiers to the clipboard,
' export items to files, record that an item overrides its business object, or create or update
' layout items from generated XML. CallOnActionInvoke runs the overridable per-item handler and
' then forwards the call to item extenders. Property lookups match names by suffix and can climb
' the parent chain. Every form-showing path checks m_Host first, so an item attaches to at most
' one form host.
Imports OblaTec.BW2Global.Extensions
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.iniFile
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Global.General
Imports OblaTec.BW2Global.Enums
Imports System.Windows.Forms

Namespace BusinessObjects
Partial Public Class BusinessItem
  Implements IDisposable, IntelliSensePropertyProvider, IProgressBarProvider, IControlDataProvider

  ''' <summary>
  ''' Entry point for actions that act on an item without an open instance. ItemID is the item the
  ''' menu was used on and boi describes its business object. A key matching no branch does nothing.
  ''' </summary>
  Public Shared Sub OnSharedActionInvoke(ItemID As Long, boi As Infos.BusinessObjectInfo, ActionMenuItem As SharedActions.ActionMenuItem)
    If ActionMenuItem.Key = "BW2_CopyItemGUID" Then
      ' Passing True to SetDataObject keeps the copied text on the clipboard after the application
      ' exits.
      Clipboard.SetDataObject(boi.Portal.GetItemGUIDbyID(ItemID), True)
    ElseIf ActionMenuItem.Key = "BW2_CopyItemBOGUID" Then
      Clipboard.SetDataObject(boi.GUID, True)
    ElseIf ActionMenuItem.Key = "BW2_ExportItem" Then
      ' The batch path runs only when the caller supplies more than one related ID. A single
      ' selection goes to the per-item Save-As branch below.
      If ActionMenuItem.ActionCallerInfo IsNot Nothing AndAlso ActionMenuItem.ActionCallerInfo.RelatedItemIDRange IsNot Nothing AndAlso ActionMenuItem.ActionCallerInfo.RelatedItemIDRange.Length > 1 Then
        ' CreateDirectory returns the existing folder if there is one, so this only makes sure the
        ' dialog has a start folder.
        Dim folder As System.IO.DirectoryInfo = IO.Directory.CreateDirectory(boi.Portal.Application.StartupPath & "\Exports")
        Dim FolderName As String = Nothing
        Using fbd = New FolderBrowserDialog()
          fbd.SelectedPath = folder.FullName
          ' Cancelling the dialog, or choosing no path, stops the whole export before any item is
          ' opened.
          If (fbd.ShowDialog() <> System.Windows.Forms.DialogResult.OK OrElse String.IsNullOrEmpty(fbd.SelectedPath)) Then Return
          FolderName = fbd.SelectedPath
        End Using
        For i As Integer = 0 To ActionMenuItem.ActionCallerInfo.RelatedItemIDRange.Length - 1
          Dim cid = ActionMenuItem.ActionCallerInfo.RelatedItemIDRange(i)
          ' RelatedItemBOIDRange is read at the same index as RelatedItemIDRange, so the two
          ' arrays must line up entry for entry.
          Dim cboid = ActionMenuItem.ActionCallerInfo.RelatedItemBOIDRange(i)
          Dim bsi As BusinessItem = boi.Portal.OpenItem(cid, cboid, OpenStyle.Normal)
          Try
            ' Splitting on invalid file-name characters and joining with "_" turns each bad
            ' character into an underscore. For example, "A/B:C" becomes "A_B_C".
            Dim ItemName As String = String.Join("_", boi.Portal.Cache.GetItemTextMedium(bsi).Split(IO.Path.GetInvalidFileNameChars))
            ' Adding the GUID to the name keeps files distinct when two items share the same
            ' display text.
            Dim ExportPath As String = IO.Path.Combine(FolderName, ItemName & " - " & bsi.GUID & ".BW2Item")
            bsi.Export(ExportPath, "")
          Finally
            ' Each item is closed even if its export throws, but the exception still ends the loop
            ' for the remaining items.
            bsi.Close()
          End Try
        Next
      Else
        Dim bsi As BusinessItem = boi.Portal.OpenItem(ItemID, OpenStyle.Normal, boi)
        Try
          IO.Directory.CreateDirectory(boi.Portal.Application.StartupPath & "\Exports")
          Dim ItemName As String = String.Join("_", boi.Portal.Cache.GetItemTextMedium(bsi).Split(IO.Path.GetInvalidFileNameChars))
          Dim ExportPath As String = bsi.SaveAsDialog(boi.CurrentCaption, ItemName & " - " & bsi.GUID & ".BW2Item", boi.Portal.Application.DataPath & "\Exports")
          ' An empty path means the dialog produced no file, so nothing is written.
          If ExportPath <> "" Then
            bsi.Export(ExportPath, "")
          End If
        Finally
          bsi.Close()
        End Try
      End If
    ElseIf ActionMenuItem.Key = "BW2_OpenBusinessObject" Then
      ' Opens the item whose ID is the business object's own ID and shows it.
      boi.Portal.OpenItem(boi.ID, OpenStyle.Normal, Nothing).Show()
    ElseIf ActionMenuItem.Key = "BW2_OverrideObject" Then
      Dim ItemGuid As String = boi.Portal.GetItemGUIDbyID(ItemID)
      ' A setting row is created only when the lookup for this business object and item pair
      ' yields 0, so repeating the action adds no second row. Single quotes are doubled so the
      ' GUIDs stay inside the SQL literals.
      If CLng(boi.Portal.GetSQLValue("SELECT BusinessObjectSetting_ID FROM tbw2BusinessObjectSettings WHERE BusinessObjectSetting_BusinessObject_Guid='" & boi.GUID.Replace("'", "''") & "' AND BusinessObjectSetting_Item_Guid='" & ItemGuid.Replace("'", "''") & "'")) = 0 Then
        Dim db As DBScript = boi.Portal.CreateDBScript()
        ' The save and the server event go into one script and commit together when Execute runs.
        db.AddBeginTransaction()
        db.AddCommitAllTransactionsOnExecute()
        Dim bs As BusinessItem = boi.Portal.CreateItem("ffa6e226-5ddb-498c-94c7-c123e4fe352f", True)
        bs.Properties("BusinessObjectSetting_BusinessObject_Guid").Value = boi.GUID
        bs.Properties("BusinessObjectSetting_Item_Guid").Value = ItemGuid
        bs.Properties("BusinessObjectSetting_Overridden").Value = True
        ' Saving into the script instead of directly means nothing is written until db.Execute.
        bs.SaveAndCloseToDBScript(db, False)
        boi.Portal.PostServerEvent(db, BW2Global.ServerEventEnum.UpdateEvent, ItemID, boi.ID, boi.Portal.User.ID, Long.MaxValue, "", "")
        db.Execute()
        ' After the commit, a TreeGrid caller gets its row's flag set locally and is redrawn, so
        ' the grid does not have to be reloaded.
        If TypeOf (ActionMenuItem.ActionCallerInfo.CallingObject) Is Controls.TreeGrid Then
          With CType(ActionMenuItem.ActionCallerInfo.CallingObject, Controls.TreeGrid)
            If .IDColumn <> "" AndAlso .InnerTable.Columns("BW2OverriddenObject") Then
              .InnerTable.SetValue(.InnerTable.GetRowIndex(ItemID, .IDColumn), "BW2OverriddenObject", True)
              .RefreshDataLocal()
            End If
          End With
        End If
      End If
    ElseIf ActionMenuItem.Key = "BW2_OpenWebLayout" Then
      Dim boid As Long = boi.ID
      ' When this flag on the business object is set, the layout is keyed by the item ID instead
      ' of the business object ID.
      If boi("7bab845a-7270-4a6e-8b33-0b16bb2a8482") Then boid = ItemID
      Dim lid As Long = CLng(boi.Portal.GetSQLValue("SELECT Layout_ID FROM tbw2Layouts WHERE Layout_BusinessObject_ID=" & boid))
      ' With no layout row, XML is generated and a new layout item is saved and shown. Otherwise
      ' the existing layout opens for writing, and its contents are not regenerated.
      If lid = 0 Then
        Dim LayoutXML As String = ExportLayoutToXML(ActionMenuItem, ItemID, boi)
        Dim layout As BusinessItem = boi.Portal.CreateItem("91a4a94c-5d7f-47e3-af3b-08e7d917bc9a", True)
        layout.Properties("Layout_BusinessObject_ID").Value = boid
        layout.Properties("Layout_Layout").Value = LayoutXML
        layout.Save()
        layout.Show()
      Else
        boi.Portal.OpenItem(lid, OpenStyle.OpenForWrite, Nothing).Show()
      End If
    ElseIf ActionMenuItem.Key = "BW2_ExportWebLayoutToClipboard" Then
      ' Each clipboard branch builds a different XML export and places the text on the clipboard
      ' unchanged.
      Dim LayoutXML As String = ExportLayoutToXML(ActionMenuItem, ItemID, boi)
      Clipboard.SetDataObject(LayoutXML, True)
    ElseIf ActionMenuItem.Key = "BW2_ExportBOInfoToClipboard" Then
      Dim LayoutXML As String = ExportBOInfoToXML(ActionMenuItem, ItemID, boi)
      Clipboard.SetDataObject(LayoutXML, True)
    ElseIf ActionMenuItem.Key = "BW2_ExportBItemToClipboard" Then
      Dim LayoutXML As String = ExportBItemToXML(ActionMenuItem, ItemID, boi)
      Clipboard.SetDataObject(LayoutXML, True)
    ElseIf ActionMenuItem.Key = "BW2_ExportWebBrowseLayoutToClipboard" Then
      Dim LayoutXML As String = ExportBrowseLayoutToXML(ActionMenuItem, ItemID, boi)
      Clipboard.SetDataObject(LayoutXML, True)
    ElseIf ActionMenuItem.Key = "BW2_OverrideWebLayout" Then
      Dim boid As Long = boi.ID
      If boi("7bab845a-7270-4a6e-8b33-0b16bb2a8482") Then boid = ItemID
      ' Column 0 is the layout ID and column 1 is its lock flag, read below.
      Dim row = boi.Portal.GetSQLTableRow("SELECT Layout_ID, Layout_LayoutLock FROM tbw2Layouts WHERE Layout_BusinessObject_ID=" & boid)
      Dim lid As Long = 0
      If row Is Nothing = False AndAlso row.Length > 0 Then
        lid = CLng(row(0))
      End If
      ' With no layout yet, a new layout item is created and closed without being shown.
      If lid = 0 Then
        Dim LayoutXML As String = ExportLayoutToXML(ActionMenuItem, ItemID, boi)
        Dim layout As BusinessItem = boi.Portal.CreateItem("91a4a94c-5d7f-47e3-af3b-08e7d917bc9a", True)
        layout.Properties("Layout_BusinessObject_ID").Value = boid
        layout.Properties("Layout_Layout").Value = LayoutXML
        layout.SaveAndClose()
      Else
        ' An existing layout is overwritten only when its lock flag is false. A locked layout is
        ' left as it is, and the user is not told.
        If (row Is Nothing = False AndAlso row.Length > 0 AndAlso Not CBool(row(1))) Then
          Dim LayoutXML As String = ExportLayoutToXML(ActionMenuItem, ItemID, boi)
          Dim layout As BusinessItem = boi.Portal.OpenItem(lid, OpenStyle.OpenForWrite, Nothing)
          layout.Properties("Layout_Layout").Value = LayoutXML
          layout.SaveAndClose()
        End If
      End If
    ElseIf ActionMenuItem.Key = "BW2_OverrideWebBrowseLayout" Then
      ' Same flow as BW2_OverrideWebLayout, but it reads the browse-layout lock and writes only
      ' Layout_BrowseLayout, leaving the form layout column alone.
      Dim boid As Long = boi.ID
      If boi("7bab845a-7270-4a6e-8b33-0b16bb2a8482") Then boid = ItemID
      Dim row = boi.Portal.GetSQLTableRow("SELECT Layout_ID, Layout_BrowseLayoutLock FROM tbw2Layouts WHERE Layout_BusinessObject_ID=" & boid)
      Dim lid As Long = 0
      If row Is Nothing = False AndAlso row.Length > 0 Then
        lid = CLng(row(0))
      End If
      If lid = 0 Then
        Dim BrowseLayoutXML As String = ExportBrowseLayoutToXML(ActionMenuItem, ItemID, boi)
        Dim layout As BusinessItem = boi.Portal.CreateItem("91a4a94c-5d7f-47e3-af3b-08e7d917bc9a", True)
        layout.Properties("Layout_BusinessObject_ID").Value = boid
        layout.Properties("Layout_BrowseLayout").Value = BrowseLayoutXML
        layout.SaveAndClose()
      Else
        If (row Is Nothing = False AndAlso row.Length > 0 AndAlso Not CBool(row(1))) Then
          Dim BrowseLayoutXML As String = ExportBrowseLayoutToXML(ActionMenuItem, ItemID, boi)
          Dim layout As BusinessItem = boi.Portal.OpenItem(lid, OpenStyle.OpenForWrite, Nothing)
          layout.Properties("Layout_BrowseLayout").Value = BrowseLayoutXML
          layout.SaveAndClose()
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' The base handler runs first, then extenders get "OnActionInvoke" with the same menu item, so
  ''' they see any state the base handler left.
  ''' </summary>
  Public Sub CallOnActionInvoke(ByVal ActionMenuItem As SharedActions.ActionMenuItem)
    OnActionInvoke(ActionMenuItem)
    InvokeItemExtenderMethod("OnActionInvoke", New Object() {ActionMenuItem})
  End Sub

  ''' <summary>
  ''' This method is invoked, when the user clicks on a dynamic menu action.
  ''' </summary>
  Protected Overridable Sub OnActionInvoke(ByVal ActionMenuItem As SharedActions.ActionMenuItem)
    If ActionMenuItem.Key = "BW2_CopyToSolution" Then
      If ActionMenuItem.ActionCallerInfo.IsToInvokeMsgBox("Do you really want to copy the item(s) to a different solution?", "CopyToSolution", MessageBoxStyle.Question, Nothing) Then
        ' Only the first item of a multi-item call asks for the target solution. Its GUID is
        ' stored in ActionCallerInfo and reused for the rest. Setting MultiActionAnswer to Cancel
        ' signals that no solution was chosen.
        If ActionMenuItem.ActionCallerInfo.IsFirst Then
          Dim ItemID As Long = Browse("fdd6c153-1360-46b2-b4cf-6d31648c4f6c", 0, "", "", MessageBoxButton.OK)
          If ItemID = 0 Then
            ActionMenuItem.ActionCallerInfo.MultiActionAnswer = MessageBoxButton.Cancel
            Return
          End If
          ActionMenuItem.ActionCallerInfo("SolutionGuid") = Portal.GetItemGUIDbyID(ItemID)
        End If
        Dim iE = Properties.GetEnumerator
        Dim ht As New Hashtable()
        ' For this business object, the copy gets an empty CaptionKey.
        If BusinessObject.GUID = "6757bd16-bb73-4418-96b9-0371e087edee" Then
          ht("CaptionKey") = ""
        End If
        ' Every property that browses solutions is set to the target solution GUID in the copy.
        While iE.MoveNext
          Dim p As BusinessProperty = CType(iE.Current, DictionaryEntry).Value
          If p.BrowseGUID = "fdd6c153-1360-46b2-b4cf-6d31648c4f6c" Then
            ' Business-Solution
            ht(p.Name) = ActionMenuItem.ActionCallerInfo("SolutionGuid")
          End If
        End While
        Dim bi As BusinessItem = CreateItemCopy(ht)
        ' The GUID is read before SaveAndClose because later steps still need it.
        Dim CopyItemGUID As String = bi.GUID
        Try
          bi.SaveAndClose()
          If BusinessObject.GUID = "6757bd16-bb73-4418-96b9-0371e087edee" Then
            ' Language-Translation
            Dim ti As TranslationCache.TranslationCacheItem
            ' The translation is looked up by the original item's CaptionKey and solution, not by
            ' the copy's.
            If CStr(Properties("CaptionKey").Value) <> "" Then
              ti = Portal.Translation(CStr(Properties("CaptionKey").Value), CStr(Properties("BusinessSolutionGUID").Value))
            End If
            ' A found translation item is copied into the target solution, with its code and
            ' business object GUID pointing at the new copy.
            If ti.ID <> 0 Then
              Try
                ' Copy Translation-Item to new Solution
                Dim i As BusinessItem = OpenItem(ti.ID, OpenStyle.OpenReadOnly, boi:=Nothing)
                ht.Clear()
                ht("Translation_BusinessSolution_Guid") = ActionMenuItem.ActionCallerInfo("SolutionGuid")
                ht("Translation_Code") = "BusinessObject_" & CopyItemGUID
                ht("Translation_BusinessObject_Guid") = CopyItemGUID
                bi = i.CreateItemCopy(ht)
                bi.SaveAndClose()
              Catch
              End Try
            End If
          End If
          Portal.Trace.Log("Copying item '" & Portal.Cache.GetItemTextMedium(ID) & "' to different solution " & CStr(ActionMenuItem.ActionCallerInfo("SolutionGuid")), Me)
        Finally
          ' Close is wrapped separately so a failure there does not hide an earlier exception.
          Try
            bi.Close()
          Catch
          End Try
        End Try
      End If
    End If
  End Sub

  '''<summary> This method is invoked, if Setting a Property through a DynamicAction. It has to be overidden, if the property may be changed and the changes are made in the Body-Function
  '''</summary>
  Public Overridable Function OnInvokeActionSetPropertyValue(ByVal propName As String,
                                                             value As Object) As Boolean Implements IControlDataProvider.OnInvokeActionSetPropertyValue
    ' Only writable properties are assigned. False tells the caller that a read-only property was
    ' left unchanged.
    If Properties(propName).ReadOnly = False Then
      Properties(propName).Value = value
      OnInvokeActionSetPropertyValue = True
    Else
      OnInvokeActionSetPropertyValue = False
    End If
  End Function

  '''<summary>Return True if the value was determined (eg. Browsing) otherwise False
  '''</summary>
  Public Function TryGetValueForSetPropertyValueAction(ByVal propName As String,
                                                       ByRef value As Object,
                                                       ByVal existRestriction As Boolean) As Boolean Implements IControlDataProvider.TryGetValueForSetPropertyValueAction
    Dim bp As BusinessProperty = Properties(propName)
    Dim ValueValidationRuleSQL As String = ""
    ' With a restriction, the property's validation-rule SQL limits what the browse dialog offers.
    If existRestriction Then
      ValueValidationRuleSQL = bp.GetValidationRuleSQL()
    End If
    Dim dlgResult As MessageBoxButton
    value = Browse(bp.BrowseGUID, CLng(bp.Value), ValueValidationRuleSQL, "", dlgResult)
    ' Returns True unless the dialog was cancelled. value holds whatever Browse returned either
    ' way.
    If dlgResult <> MessageBoxButton.Cancel Then
      TryGetValueForSetPropertyValueAction = True
    Else
      bp = Nothing
    End If
  End Function

  <CallableAction(CallableActionMode.Interactive Or CallableActionMode.DisableBatchOpen)>
  Public Overridable Sub InvokeDefaultAction()
    ' The default action shows the item's form.
    Show()
  End Sub

  ''' <summary>
  ''' An exact name match wins. Otherwise the first name in GetNames order that ends with the suffix
  ''' is used. Returns Nothing if no name matches.
  ''' </summary>
  Public Function FindProperty(ByVal NameEndsWith As String) As BusinessProperty
    If Properties.Exists(NameEndsWith) Then
      FindProperty = Properties(NameEndsWith)
    Else : Dim names() As String = Properties.GetNames
      For i As Integer = 0 To names.Length - 1
        If names(i).EndsWith(NameEndsWith) Then
          FindProperty = Properties(names(i))
          Exit For
        End If
      Next
    End If
  End Function
  ''' <summary>
  ''' Returns every property whose name ends with the suffix, in GetNames order. For names "A_Mail",
  ''' "B_Mail" and "C" with suffix "_Mail", it returns two properties. With no match, ps_length and
  ''' ps.Length are both 0, so an empty array is returned.
  ''' </summary>
  Public Function FindProperties(ByVal NameEndsWith As String) As BusinessProperty()
    Dim names() As String = Properties.GetNames
    Dim i As Integer
    Dim ps(-1) As BusinessProperty
    Dim ps_length As Integer = 0
    For i = 0 To names.GetUpperBound(0)
      If names(i).EndsWith(NameEndsWith) Then
        ' The array grows one slot at a time, only when the next index would fall past its end.
        If ps_length > ps.GetUpperBound(0) Then ReDim Preserve ps(ps_length)
        ps(ps_length) = Properties(names(i))
        ps_length = ps_length + 1
      End If
    Next
    If ps_length <> ps.Length Then ReDim Preserve ps(ps_length - 1)
    FindProperties = ps
  End Function

  ''' <summary>
  ''' Returns Nothing both when no property matches and when the matched property's value is
  ''' Nothing.
  ''' </summary>
  Protected Function FindPropertyValue(ByVal NameEndsWith As String) As Object
    Dim p As BusinessProperty = FindProperty(NameEndsWith)
    If p IsNot Nothing Then
      FindPropertyValue = p.Value
    End If
  End Function

  ''' <summary>
  ''' The search starts at the parent, not at this item, and climbs until a parent has a match or
  ''' the chain ends.
  ''' </summary>
  Protected Function FindParentProperty(ByVal NameEndsWith As String) As BusinessProperty
    Dim cItem As BusinessItem
    Dim p As BusinessProperty
    cItem = Parent()
    While cItem IsNot Nothing
      p = cItem.FindProperty(NameEndsWith)
      If p IsNot Nothing Then
        FindParentProperty = p
        Exit While
      End If
      cItem = cItem.Parent()
    End While
  End Function

  Protected Function FindParentPropertyValue(ByVal NameEndsWith As String) As Object
    Dim p As BusinessProperty = FindParentProperty(NameEndsWith)
    If p IsNot Nothing Then
      FindParentPropertyValue = p.Value
    End If
  End Function

  ''' <summary>
  ''' Appends an entry to the application-wide list kept for this item, in call order. NoOpenID is
  ''' the inverse of MayBeOpenedFromAction.
  ''' </summary>
  Public Sub AddActionHistoryEntry(ByVal ForItemID As Long, ByVal ActionHistoryKey As String, Optional ByVal MayBeOpenedFromAction As Boolean = True)
    Dim ahi As New ActionHistoryInfo
    ahi.ItemID = ForItemID
    ahi.Key = ActionHistoryKey
    ahi.NoOpenID = Not MayBeOpenedFromAction
    ahi.RefHost = Host

    If Application.m_ItemsCreatedByAction.ContainsKey(Me) Then
      Dim ahis() As ActionHistoryInfo = Application.m_ItemsCreatedByAction(Me)
      ' ReDim Preserve copies the array on each append, and the grown array is stored back into
      ' the map.
      ReDim Preserve ahis(ahis.GetUpperBound(0) + 1)
      ahis(ahis.GetUpperBound(0)) = ahi
      Application.m_ItemsCreatedByAction(Me) = ahis
    Else
      Application.m_ItemsCreatedByAction.Add(Me, New ActionHistoryInfo() {ahi})
    End If
  End Sub
  ''' <summary>
  ''' Friend wrapper that lets framework code trigger the protected overridable hook.
  ''' </summary>
  Friend Sub QueryActionRestriction(ByVal cea As ControlEventArg)
    OnQueryActionRestriction(cea)
  End Sub
  ''' <summary>
  ''' Needs TriggerQueryAction=True for theEvent (e.g. for tbw2Lists)
  ''' </summary>
  Protected Overridable Sub OnQueryActionRestriction(ByVal cea As ControlEventArg)
  End Sub

  ''' <summary>
  ''' Returns pairs of (address, property name) sorted by property name. Counting email-typed
  ''' property infos first skips the property scan on objects that have none.
  ''' </summary>
  Public Overridable Function QueryEmailAddresses() As List(Of KeyValuePair(Of String, String))
    Dim res As New List(Of KeyValuePair(Of String, String))
    Dim num As Integer = 0
    For i As Integer = 0 To BusinessObject.PropertyInfos.Count - 1
      If BusinessObject.PropertyInfos(i).m_ContentType = Infos.PropertyInfo.ContentType.ctEmailAddress Then num += 1
    Next
    If num > 0 Then
      Dim EmailAddresses As New HashSet(Of String)(System.StringComparer.InvariantCultureIgnoreCase)
      Dim bpl As New ArrayList
      For Each bp As BusinessProperty In Properties.GetProperties
        If bp.IsEmailAddress Then
          Dim ema As String = bp.DisplayValue("", "")
          ' Addresses are de-duplicated without regard to case. If two properties hold "a@x" and
          ' "A@X", only the first one found is kept.
          If ema <> "" AndAlso EmailAddresses.Contains(ema) = False Then
            bpl.Add(bp)
            EmailAddresses.Add(ema)
          End If
        End If
      Next
      If bpl.Count > 0 Then
        bpl.Sort(New BusinessPropertyCompareByName)
        For i As Integer = 0 To bpl.Count - 1
          Dim bp As BusinessProperty = CType(bpl(i), BusinessProperty)
          res.Add(New KeyValuePair(Of String, String)(bp.DisplayValue("", ""), bp.Name))
        Next
      End If
    End If
    Return res
  End Function
  <CallableAction(CallableActionMode.None)>
  Public Sub OverrideWebLayout()
    ' Per-item version of the shared BW2_OverrideWebLayout branch. Here lid is the layout's key
    ' and boid is this item's ID, the reverse of the shared handler's names.
    Dim bo As Infos.BusinessObjectInfo = Me.BusinessObject
    Dim boid As Long = Me.ID
    Dim lid As Long = bo.ID
    If bo("7bab845a-7270-4a6e-8b33-0b16bb2a8482") Then lid = boid
    Dim row = bo.Portal.GetSQLTableRow("SELECT Layout_ID, Layout_LayoutLock FROM tbw2Layouts WHERE Layout_BusinessObject_ID=" & lid)
    Dim layoutid As Long = 0
    If row Is Nothing = False AndAlso row.Length > 0 Then
      layoutid = CLng(row(0))
    End If
    If layoutid = 0 Then
      Dim LayoutXML As String = ExportLayoutToXML(Nothing, boid, bo)
      Dim layout As BusinessItem = bo.Portal.CreateItem("91a4a94c-5d7f-47e3-af3b-08e7d917bc9a", True)
      layout.Properties("Layout_BusinessObject_ID").Value = lid
      layout.Properties("Layout_Layout").Value = LayoutXML
      layout.SaveAndClose()
    Else
      ' As in the shared handler, a locked layout is not overwritten.
      If (row Is Nothing = False AndAlso row.Length > 0 AndAlso Not CBool(row(1))) Then
        Dim LayoutXML As String = ExportLayoutToXML(Nothing, boid, bo)
        Dim layout As BusinessItem = bo.Portal.OpenItem(layoutid, OpenStyle.OpenForWrite, Nothing)
        layout.Properties("Layout_Layout").Value = LayoutXML
        layout.SaveAndClose()
      End If
    End If
  End Sub
  <CallableAction(CallableActionMode.None)>
  Public Sub OpenWebLayout()
    ' Per-item version of the shared BW2_OpenWebLayout branch, keyed the same way as
    ' OverrideWebLayout.
    Dim bo As Infos.BusinessObjectInfo = Me.BusinessObject
    Dim boid As Long = Me.ID
    Dim lid As Long = bo.ID
    If bo("7bab845a-7270-4a6e-8b33-0b16bb2a8482") Then lid = boid
    Dim layoutid As Long = CLng(bo.Portal.GetSQLValue("SELECT Layout_ID FROM tbw2Layouts WHERE Layout_BusinessObject_ID=" & lid))
    If layoutid = 0 Then
      Dim LayoutXML As String = ExportLayoutToXML(Nothing, boid, bo)
      Dim layout As BusinessItem = bo.Portal.CreateItem("91a4a94c-5d7f-47e3-af3b-08e7d917bc9a", True)
      layout.Properties("Layout_BusinessObject_ID").Value = lid
      layout.Properties("Layout_Layout").Value = LayoutXML
      layout.Save()
      layout.Show()
    Else
      bo.Portal.OpenItem(layoutid, OpenStyle.OpenForWrite, Nothing).Show()
    End If
  End Sub

  ''' <summary>
  ''' A controller item supplies its own host form. Any other item builds a BW2Form, and its host is
  ''' stored in m_Host before SetLayout runs, so the Show guards then treat the item as shown.
  ''' </summary>
  Private Function ShowItem(ByVal restHidden As Boolean) As Object
    AssertLeaseObject()
    If TypeOf Me Is IController Then
      Return DirectCast(Me, IController).GetFormHost().GetHostFormWithSettings()
    Else
      Dim botw As New BW2Form(Me)
      m_Host = botw.MainHost
      SetLayout()
      botw.Activation = Activation
      ' With restHidden True, the form is built and laid out but not displayed.
      If restHidden = False Then
        botw.MainHost.ShowForm(False)
      End If
      Return botw
    End If
  End Function
  ''' <summary>
  ''' Returns Nothing when the item already has a host. Otherwise it returns the form ShowItem
  ''' produced, run through Application.Invoke.
  ''' </summary>
  Public Function ShowForm(ByVal RestHidden As Boolean) As Object
    If m_Host IsNot Nothing Then
      Return Nothing
    Else
      Return Application.Invoke(New ShowItemFormDelegate(AddressOf ShowItem), New Object() {RestHidden})
    End If
  End Function
  ''' <summary>
  ''' Does the same as ShowForm but discards the form, so calling it on an item that already has a
  ''' host does nothing.
  ''' </summary>
  Public Overloads Sub Show(ByVal RestHidden As Boolean)
    If m_Host Is Nothing Then
      Application.Invoke(New ShowItemFormDelegate(AddressOf ShowItem), New Object() {RestHidden})
    End If
  End Sub
  Private Sub IControlDataProvider_ShowForm(RestHidden As Boolean) Implements IControlDataProvider.ShowForm
    Me.Show(RestHidden)
  End Sub

  <CallableAction(CallableActionMode.Interactive Or CallableActionMode.DisableBatchOpen)>
  Public Overloads Sub Show()
    Me.Show(False)
  End Sub

  ''' <summary>
  ''' Attaches to the given host and loads a serialized layout from the bytes. On failure, the
  ''' reader and stream are closed, the original exception is traced, and a generic exception is
  ''' thrown.
  ''' </summary>
  Public Overloads Sub Show(ByVal b() As Byte, ByVal fh As FormHost)
    If m_Host Is Nothing Then
      m_Host = fh
      m_Host.SetBusinessItem(Me, Nothing)
      Dim ms As New System.IO.MemoryStream(b)
      Dim br As New System.IO.BinaryReader(ms)
      Try
        m_Host.SetLayout(br)
      Catch ex As Exception
        br.Close()
        ms.Close()
        Portal.m_Trace.BW2Trace(ex, Me)
        Throw New Exception("unable to show layout !")
      End Try
      br.Close()
      ms.Close()
      ' The layout-complete callback and VisibleChanged run only after the layout has loaded.
      CallOnLayoutComplete()
      RaiseEvent VisibleChanged(True)
    End If
  End Sub

  ''' <summary>
  ''' Builds a new form and loads the layout from the caller's stream. The host is stored before
  ''' loading, so a failed load leaves m_Host set.
  ''' </summary>
  Friend Overloads Sub Show(ByRef ms As System.IO.MemoryStream)
    If m_Host Is Nothing Then
      Dim botw As New BW2Form(Me)
      m_Host = botw.MainHost
      Dim br As New System.IO.BinaryReader(ms)
      Try
        m_Host.SetLayout(br)
      Catch ex As Exception
        br.Close()
        ms.Close()
        Portal.m_Trace.BW2Trace(ex, Me)
        Throw New Exception("unable to show layout !")
      End Try
      br.Close()
      CallOnLayoutComplete()
      DirectCast(m_Host, ExtendedFormHost).ShowForm(False)
      RaiseEvent VisibleChanged(True)
    End If
  End Sub

  ''' <summary>
  ''' Attaches to an existing host. It throws if the host is missing or this item already has one.
  ''' The host's previous chain is deactivated first.
  ''' </summary>
  Public Overloads Sub Show(ByVal Host As FormHost)
    If Host Is Nothing Then Throw New Exception
    If m_Host IsNot Nothing Then
      Throw New Exception
    End If
    AssertLeaseObject()
    Try
      Host.DeActivateChain()
    Catch
      Throw New Exception("unable to unload old layout")
    End Try
    m_Host = Host
    ' If the host refuses the item, m_Host is cleared and nothing is laid out or raised.
    If Host.SetBusinessItem(Me, Nothing) = False Then
      m_Host = Nothing
    Else
      SetLayout()
      ' Initial focus is set only on extended hosts that have no active control, and only when
      ' Activation is set.
      If Host.ActiveControl Is Nothing AndAlso TypeOf (Host) Is ExtendedFormHost AndAlso Activation Then
        Host.SetFirstFocus(False)
      End If
      RaiseEvent VisibleChanged(True)
    End If
  End Sub
End Class
End Namespace
