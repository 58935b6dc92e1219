' Explorer navigation across three item types: ExplorerSecondLevel lists the views of one
' sub-structure in a tree grid fed by the running Explorer start item, ExplorerView opens a chosen
' view's business object or a nested second level in a host, and ExplorerViewFilter controls saved
' custom filters. Table data travels from Explorer.GetSubTable into the cached m_table through the
' StuctureUpdated event, and the grid's refresh request then picks that table up. Row selection
' and the OpenInNewWindow action both go through ExplorerView.OpenInHost. When a view has exactly
' one filterable control, a toolbar button saves the current filter as a new view filter record,
' after which the Explorer is refreshed and the new row selected.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Export
Imports OblaTec.BW2Global
Imports ps = OblaTec.BW2Browser.Forms.MessageBoxParam.StandardButtonsEnum
Imports rs = OblaTec.BW2Browser.Forms.MessageBoxParam.ResultEnum
Imports System.Drawing.Printing


Namespace KnowledgeDesktop
''' <summary>
''' Second Structure level of Explorer
''' </summary>
''' <remarks></remarks>
Public Class ExplorerSecondLevel
  Inherits OblaTec.Bw2browser.Businessobjects.BusinessItem

  'Runtime Properties

  'set by Parent Explorer Items
  Private m_table As Table
  ''' <summary>
  ''' Sub-structure whose table this level shows; set from the Runtime_FromSubStructure property and
  ''' also used as the key for user settings.
  ''' </summary>
  Private m_FromSubStructureID As Long
  ''' <summary>
  ''' View row in the Explorer grid whose caption titles this level; zero means the business object
  ''' caption is used instead.
  ''' </summary>
  Private m_FromViewID As Long

  ''' <summary>
  ''' Registers both runtime properties so OpenInHost can assign them right after CreateItem; their
  ''' changes arrive in OnPropertyChanged.
  ''' </summary>
  Protected Overrides Sub OnCreate()
    Properties.Add("Runtime_FromSubStructure", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal)
    Properties.Add("Runtime_FromViewID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal)
  End Sub

  Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As BW2Browser.Forms.ControlEventArg)

    If sender.Name = "TGViews" Then
      Select Case e.Name
        Case OblaTec.BW2Browser.Forms.Control.DataRefreshingEventName
					' Grid data only comes from an Explorer start item; without one the event is
					' left unhandled.
					If Application.StartItem Is Nothing OrElse Not TypeOf Application.StartItem Is Explorer Then Exit Sub
          Dim DataRefresh As OblaTec.BW2Browser.Controls.TreeGrid.RefreshingData = e
          ' Hands over the table cached by ParentStructureUpdated; it is Nothing after a
          ' sub-structure change until the Explorer raises its next update.
          DataRefresh.Table = m_table
          DataRefresh.Handled = True
        Case Control.SelectedRowChangedEventName
          Try
            Dim TGrid As OblaTec.BW2Browser.Controls.TreeGrid = sender
            Dim OpenItemID As Long = 0
            ' The open-item column is optional; when it is absent OpenItemID stays 0, so
            ' OpenInHost creates a new item of the view's business object instead of opening an
            ' existing one.
            If TGrid.InnerTable.Columns.Exists("View_Open_Item_ID") Then
              OpenItemID = TGrid.InnerTable.GetValue("View_Open_Item_ID")
            End If
            Dim Host As OblaTec.BW2Browser.Forms.FormHost
            ' A layout without a FormHostView control makes this lookup fail; the exception is
            ' swallowed and the selection then opens nothing.
            Try
              Host = Me.Host.Control("FormHostView")
            Catch
              Host = Nothing
            End Try
            If Not Host Is Nothing Then ExplorerView.OpenInHost(Me, Host, sender.SelectedItemID, TGrid.InnerTable.GetValue("View_Overview_BusinessObject_ID"), OpenItemID)
            TGrid = Nothing
          Catch bwse As BW2SecurityException
            Portal.Trace.Log(bwse, Me)
          End Try
      End Select
    End If

  End Sub

  Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
    If sender.Name = "RunTime_FromSubStructure" Then
      ' Dropping the cached table keeps the grid from showing the previous sub-structure's rows
      ' until the Explorer delivers the new table.
      m_table = Nothing
      m_FromSubStructureID = sender.Value
      ' Settings are keyed per sub-structure, so each keeps its own grid layout; for example
      ' sub-structure 42 reads the settings stored under "42".
      UserSettings.SetBusinessObjectGUID(CStr(m_FromSubStructureID))
      UserSettings.Read()
      If Not Host Is Nothing Then
        CType(Host.Control("TGViews"), TreeGrid).RefreshData()
      End If
    ElseIf sender.Name = "RunTime_FromViewID" Then
      m_FromViewID = sender.Value
      SetCaption()
    End If
  End Sub

  Private Sub SetCaption()
    If Not Host Is Nothing Then
      Dim caption As String = ""
      ' The caption lookup needs a non-zero view ID and a running Explorer; GetRowIndex finds the
      ' view row in the Explorer's own TGViews grid.
      If Not m_FromViewID = 0 AndAlso Not Application.StartItem Is Nothing AndAlso TypeOf Application.StartItem Is Explorer Then
        With CType(DirectCast(Application.StartItem, Explorer).Host.Control("TGViews"), TreeGrid)
          caption = CStr(.InnerTable.GetValue(.GetRowIndex(m_FromViewID), "View_Caption"))
        End With
      End If
      If caption = "" Then
        caption = Me.BusinessObject.CurrentCaption
      End If
      Host.CurrentCaption = caption
    End If
  End Sub

  Protected Overrides Sub OnLayout()
    If Not Application.StartItem Is Nothing AndAlso TypeOf Application.StartItem Is Explorer Then
      ' Paired with the RemoveHandler in OnClose, so the Explorer stops calling this item once it
      ' is closed.
      AddHandler CType(Application.StartItem, Explorer).StuctureUpdated, AddressOf ParentStructureUpdated
      SetCaption()
    End If

  End Sub

  Private Sub ParentStructureUpdated(ByVal sender As Explorer)
    If Not Host Is Nothing Then
      ' Each Explorer update is narrowed to this level's sub-structure, registered for view-count
      ' watching under this item's GUID, then cached for the next DataRefreshing event.
      Dim tbl As Table = sender.GetSubTable(m_FromSubStructureID)
      sender.ViewCountWatchSet(GUID, tbl)
      m_table = tbl
      ' InvalidateData makes the grid request data again, which lands in OnControlEvent and picks
      ' up m_table.
      CType(Host.Control("TGViews"), TreeGrid).InvalidateData()
    End If
  End Sub

  Protected Overrides Sub OnClose(ByRef Cancel As Boolean)
    ' The base runs first so a cancelled close keeps the subscription and the count watch in
    ' place.
    MyBase.OnClose(Cancel)
    If Not Cancel AndAlso Not Application.StartItem Is Nothing AndAlso TypeOf Application.StartItem Is Explorer Then
      RemoveHandler CType(Application.StartItem, Explorer).StuctureUpdated, AddressOf ParentStructureUpdated
      CType(Application.StartItem, Explorer).ViewCountWatchClear(GUID)
    End If
  End Sub

End Class


''' <summary>
''' Last Structure level of Explorer
''' </summary>
''' <remarks></remarks>
Public Class ExplorerView
  Inherits BusinessSuiteBase

  Protected Overrides Sub OnLayout()
    'ignore all errors
    On Error Resume Next
    ' With On Error Resume Next, a missing View_CountSQL property or control does not stop the
    ' layout.
    MyBase.OnLayout()
    Properties("View_CountSQL").FindControl().ContainsSQL = True
  End Sub

  ''' <summary>
  ''' Offers the two runtime properties to IntelliSense as [{name}] placeholders under an Explorer
  ''' group.
  ''' </summary>
  Public Overrides Sub OnCollectIntelliSenseItems(ByVal ispp As OblaTec.BW2Browser.Forms.IntelliSensePropertyCollector)
    MyBase.OnCollectIntelliSenseItems(ispp)
    Dim name As String
    ispp.AddGroup("Explorer", "Explorer", "")
    name = "Runtime_FromViewID"
    ispp.Add(name, name, "[{" & name & "}]", "Explorer")
    name = "Runtime_FromSubStructure"
    ispp.Add(name, name, "[{" & name & "}]", "Explorer")
  End Sub

  Protected Overrides Sub OnSyncUIState(ByVal reason As BusinessProperty)
    ' A Nothing reason means a full sync; otherwise only a change of the business object requires
    ' the browse target of View_Open_Item_ID to be updated.
    If reason Is Nothing OrElse reason.Name = "View_Overview_BusinessObject_ID" Then
      Dim BOID As Long = Properties("View_Overview_BusinessObject_ID").Value
      ' A zero or unknown business object ID clears the browse GUID, so the open-item field never
      ' browses an object type that does not exist.
      If BOID = 0 OrElse Not Portal.ConfigurationInfo.BusinessObjectInfos.Exists(BOID) Then
        Properties("View_Open_Item_ID").BrowseGUID = ""
      Else
        Properties("View_Open_Item_ID").BrowseGUID = Portal.ConfigurationInfo.BusinessObjectInfos(BOID).GUID
      End If
    End If
  End Sub

  <OblaTec.BW2Browser.BusinessObjects.CallableAction(OblaTec.BW2Browser.BusinessObjects.CallableActionMode.None)> _
  Public Overridable Sub OpenInNewWindow()
    Try
      ' Expects a TreeGrid as the calling object; any other caller raises a cast exception that is
      ' caught and logged below.
      Dim TGrid As OblaTec.BW2Browser.Controls.TreeGrid = ActionCallerInfo.CallingObject
      Dim OpenItemID As Long = 0
      If TGrid.InnerTable.Columns.Exists("View_Open_Item_ID") Then
        OpenItemID = TGrid.InnerTable.GetValue("View_Open_Item_ID")
      End If
      Dim SubStructureID As Long = 0
      Try
        ' A view opens as a nested second level only when its RunTimeCreateSubStructure value
        ' equals the selected row ID; for example row 17 with value 17 gives 17, while row 17 with
        ' value 5 gives 0. A missing column leaves 0.
        SubStructureID = TGrid.InnerTable.GetValue("RunTimeCreateSubStructure")
        If SubStructureID <> TGrid.SelectedItemID Then SubStructureID = 0
      Catch
        'nuttin
      End Try
      ' Passing Nothing as the host makes OpenInHost show the item in its own window.
      OpenInHost(Me, Nothing, TGrid.SelectedItemID, TGrid.InnerTable.GetValue("View_Overview_BusinessObject_ID"), OpenItemID, SubStructureID, TGrid.InnerTable.GetValue("View_Caption"), TGrid.InnerTable.GetValue("View_Picturename"))
      TGrid = Nothing
    Catch ex As Exception
      Portal.Trace.Log(ex, Me)
    End Try
  End Sub

  ''' <summary>
  ''' Two paths: a non-zero SubStructureID opens a second-level item for that sub-structure,
  ''' otherwise the view's item is opened or created. Both end by setting caption and icon on
  ''' whichever host ended up showing the item.
  ''' </summary>
  Friend Shared Sub OpenInHost(ByVal StartItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem, ByVal targetHost As OblaTec.BW2Browser.Forms.FormHost, ByVal ViewID As Long, ByVal ViewBOID As Long, Optional ByVal OpenItemID As Long = 0, Optional ByVal SubStructureID As Long = 0, Optional ByVal title As String = "", Optional ByVal picturename As String = "", Optional ByVal AllowUserFilter As Boolean = False)


    If SubStructureID <> 0 Then
      Dim item As BusinessItem = StartItem.CreateItem("e56b2d10-7aeb-4834-ae4a-5f03775c2038", False)
      ' Setting these fires OnPropertyChanged on the new item, which loads its settings and sets
      ' its caption.
      item.Properties("Runtime_FromSubStructure").Value = SubStructureID
      item.Properties("Runtime_FromViewID").Value = ViewID
      Try
        If targetHost Is Nothing Then
					item.Show()
          targetHost = item.Host
          item.Host.AllowHide = True
          item.Host.AllowMaximize = True
          item.Host.AllowMinimize = True
        Else
          item.Show(targetHost)
        End If
      Catch
        item.Close()
        targetHost = Nothing
      End Try
    Else
      ' Saves the layout of whatever the reused host currently shows before it is replaced.
      If Not targetHost Is Nothing Then targetHost.SaveUserSettings()
      Dim BOID As Long = ViewBOID
      Dim item As BusinessItem
      If OpenItemID <> 0 Then
        'get the item
        Dim oib As Long = OpenItemID
        ' Without a business object ID the item is opened by its ID alone and the ID is read back
        ' from the opened item.
        If BOID = 0 Then
          item = StartItem.OpenItem(oib)
          If Not item Is Nothing Then BOID = item.BusinessObject.ID
        Else
          item = StartItem.OpenItem(oib, BOID)
        End If
      ElseIf BOID <> 0 Then
        item = StartItem.CreateItem(BOID)
      Else
        ' With neither an item ID nor a business object ID there is nothing to open, and the host
        ' caption is left as it was.
        Exit Sub
      End If

      If Not item Is Nothing Then
        ' Read-only items are not stamped; the property is added on demand because any business
        ' object may lack it.
        If Not item.ReadOnly Then
          'Create Property if not already exists
          If Not item.Properties.Exists("Runtime_Selected_View_ID") Then
            item.Properties.Add("Runtime_Selected_View_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal)
          End If
          item.Properties("Runtime_Selected_View_ID").Value = ViewID
        End If
        'Show item in Focus

        Try
          If targetHost Is Nothing Then
            item.Show()
            targetHost = item.Host
            item.Host.AllowHide = True
          Else
            item.Show(targetHost)
          End If
          ' Only when AllowUserFilter is True; both calls in this file leave it at its False
          ' default.
          If AllowUserFilter Then AddCustomFilterButton(item.Host)
        Catch ex As Exception
          item.Close()
          targetHost = Nothing
        End Try
      End If
    End If

    ' Callers that omit title and picturename set an empty caption and look up the icon for an
    ' empty name.
    If Not targetHost Is Nothing Then
      targetHost.CurrentCaption = title
      If TypeOf targetHost Is OblaTec.BW2Browser.Forms.ExtendedFormHost Then
        CType(targetHost, OblaTec.BW2Browser.Forms.ExtendedFormHost).CurrentIcon = StartItem.GetIcon(picturename)
      End If
    End If
  End Sub

  ''' <summary>
  ''' The button is added only when exactly one control whose name does not start with an underscore
  ''' implements IFilterableControl; a second match exits without adding anything.
  ''' </summary>
  Private Shared Sub AddCustomFilterButton(ByVal host As FormHost)
    Dim target As IFilterableControl = Nothing
    For Each item As OblaTec.BW2Browser.Forms.Control In host.GetControls
      If Not item.Name.StartsWith("_") AndAlso TypeOf item Is IFilterableControl Then
        If target Is Nothing Then
          target = item
        Else
          Exit Sub
        End If
      End If
    Next
    If Not target Is Nothing Then
      Dim tb As OblaTec.BW2Browser.Controls.ToolBar = target.FilterToolbar
      If Not tb Is Nothing Then
        ' Reserves a toolbar cell position p, into which the menu item is placed below.
        Dim p As Integer = tb.AddCell(False)
        Dim mnu As MenuItem = host.BusinessItem.Menus.Add("AddCustomFilter", "AddCustomFilter", "folder_filter_new", "")
        ' Control and view ID ride on the menu item because the shared click handler receives only
        ' the menu item.
        mnu.CustomData("Control") = target
        mnu.CustomData("View_ID") = host.BusinessItem.Properties("Runtime_Selected_View_ID").Value
        ' Called once directly so the button's enabled state matches the current selection before
        ' any change event fires.
        HandleFilterSelectionChanged(target.Filters)

        AddHandler target.Filters.FilterSelectionChanged, AddressOf HandleFilterSelectionChanged
        ' On disposal both filter handlers are detached again.
        AddHandler target.Filters.Disposed, AddressOf HandleFilterDisposed
        tb.Add(mnu, False, p)
        tb.Refresh()
        AddHandler mnu.OnClick, AddressOf MenuItemClick
        AddHandler mnu.OnRemove, AddressOf MenuItemRemoved
      End If
    End If
  End Sub
  Private Shared Sub HandleFilterDisposed(ByVal filter As OblaTec.BW2Browser.Forms.Filters)
    RemoveHandler filter.FilterSelectionChanged, AddressOf HandleFilterSelectionChanged
    RemoveHandler filter.Disposed, AddressOf HandleFilterDisposed
  End Sub
  Private Shared Sub HandleFilterSelectionChanged(ByVal filter As OblaTec.BW2Browser.Forms.Filters)
    Try
      ' Enabled only while the selected filter yields non-empty SQL; failures along the lookup
      ' chain are ignored.
      filter.Control.Container.Host.BusinessItem.Menus("AddCustomFilter").Enabled = filter.GetSelectedSQL <> ""
    Catch
      'nuttin
    End Try
  End Sub
  Private Shared Shadows Sub MenuItemClick(ByVal sender As MenuItem, ByVal button As System.Windows.Forms.MouseButtons)
    Dim target As OblaTec.BW2Browser.Forms.Control = sender.CustomData("Control")
    Dim filter_sf As IFilterableControl = sender.CustomData("Control")
    ' The current filter caption is the proposed name; a cancelled input box returns Nothing and
    ' nothing is saved.
    Dim name_init As String = filter_sf.Filters.GetSelectedCaption()
    Dim p As OblaTec.BW2Browser.Portal = target.Container.ControlDataProvider.Portal
    name_init = p.Application.StartItem.InputBox("SaveViewAs", "businessobject_350ff960-5e71-46cf-9303-53de156c44ed", "msgbox2", name_init)

    If Not name_init Is Nothing Then
      Dim tmpViewFilter As BusinessItem = p.CreateItem("350ff960-5e71-46cf-9303-53de156c44ed", True)
      tmpViewFilter.Properties("ViewFilter_View_ID").Value = CLng(sender.CustomData("View_ID"))
      tmpViewFilter.Properties("ViewFilter_User_ID").Value = p.User.ID
      Dim maxlength As Integer = tmpViewFilter.Properties("ViewFilter_Name").MaxLength
      ' Over-long names are cut to leave room for an ellipsis; for example maxlength 20 and a
      ' 30-character name keep 17 characters plus "...", exactly 20.
      If name_init.Length > maxlength Then
        name_init = name_init.Substring(0, maxlength - 3)
        name_init &= "..."
      End If
      tmpViewFilter.Properties("ViewFilter_Name").Value = name_init
      tmpViewFilter.SaveAndClose()
      Try
        ' Everything from here on runs under a catch that swallows any error, so a failed refresh
        ' does not undo the saved filter.
        Dim host As OblaTec.BW2Browser.Forms.FormHost = p.Application.StartItem.Host
        If host Is Nothing Then Exit Sub
        Dim view_host As OblaTec.BW2Browser.Forms.FormHost = host.Control("FormHostView")
        If Not view_host.BusinessItem.Properties.Exists("Runtime_Selected_View_ID") Then
          view_host.BusinessItem.Properties.Add("Runtime_Selected_View_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal)
        End If
        ' Stores the new filter's ID as the view host's selected view and writes the settings
        ' before the Explorer refreshes and TGViews selects the new row.
        view_host.BusinessItem.Properties("Runtime_Selected_View_ID").Value = tmpViewFilter.ID
        filter_sf.Filters.ClearSelectedFilter()
        view_host.BusinessItem.UserSettings.Write()
        CType(p.Application.StartItem, Explorer).RefreshData()
        host.Control("TGViews").SelectedItemID = tmpViewFilter.ID
      Catch ex As Exception
      End Try
    End If
  End Sub
  Private Shared Sub MenuItemRemoved(ByVal sender As MenuItem)
    ' Detaches the shared handlers once the menu item is removed.
    RemoveHandler sender.OnClick, AddressOf MenuItemClick
    RemoveHandler sender.OnRemove, AddressOf MenuItemRemoved
  End Sub

End Class


''' <summary>
''' Custom Explorer Views
''' </summary>
''' <remarks></remarks>
Public Class ExplorerViewFilter
  Inherits OblaTec.BW2Browser.BusinessObjects.BusinessItem

  <OblaTec.BW2Browser.BusinessObjects.CallableAction(OblaTec.BW2Browser.BusinessObjects.CallableActionMode.None)> _
  Public Overridable Sub RemoveCustomFilter()
    ' Asks for confirmation before deleting this filter.
    DeleteWithQuestion()
  End Sub

  <OblaTec.BW2Browser.BusinessObjects.CallableAction(OblaTec.BW2Browser.BusinessObjects.CallableActionMode.None)> _
  Public Overridable Sub EditCustomFilter()
    Show()
  End Sub

  <OblaTec.BW2Browser.BusinessObjects.CallableAction(OblaTec.BW2Browser.BusinessObjects.CallableActionMode.None)> _
    Public Overridable Sub RenameCustomFilter()
        Dim result As String = InputBox("RenameView", "businessobject_350ff960-5e71-46cf-9303-53de156c44ed", "msgbox2", Properties("ViewFilter_Name").Value, Nothing)
        ' An empty input leaves the name unchanged.
        If result <> "" Then
            Properties("ViewFilter_Name").Value = result
        End If
    End Sub


    Protected Overrides Sub OnCreate()
    MyBase.OnCreate()
    ' Unsaved items with ID 0 skip the permission checks.
    If ID = 0 Then Exit Sub

    ' A filter without a user ID becomes fully read-only for users lacking the role; a filter with
    ' a user keeps only its SQL read-only for them.
    If Properties("ViewFilter_User_ID").IsEmpty Then
      If Not Portal.User.IsInRole("819a0c28-d301-4ba4-a4cd-eb82ff23618a") Then
        Me.ReadOnly = True
      End If
    Else
      If Not Portal.User.IsInRole("819a0c28-d301-4ba4-a4cd-eb82ff23618a") Then
        Properties("ViewFilter_FilterSQL").ReadOnly = True
      End If
    End If

  End Sub

End Class
End Namespace
