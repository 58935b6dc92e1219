' Connects a business item to application, portal and host events, and runs every browse dialog
' the item opens: lookups of item IDs, picks from fixed lists and multi-selections. Server
' notifications first go to an overridable hook inside a Try/Catch that swallows errors; most of
' them then go to item extenders by method name. Registry changes are detected in the cache and
' delete events and reported through CallOnRegistryEntryChanged. Every ID browse builds a
' BrowseContext and passes it to DoBrowse. DoBrowse either takes IDs from the OnBrowse override or
' shows a BrowseItem, then writes the button and selection back into the same context. List
' browses clone the list, show a BrowseMultiSelectItem and restore the focused control afterwards.
Imports System.Collections.Generic
Imports System.Text
Imports OblaTec.BW2Browser.Actions
Imports OblaTec.BW2Browser.Base.Messenger
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Configuration
Imports OblaTec.BW2Browser.Controls.Design
Imports OblaTec.BW2Browser.Extender
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Shared.Interfaces


Namespace BusinessObjects
Partial Public Class BusinessItem
  Implements IDisposable, IntelliSensePropertyProvider, IProgressBarProvider, IControlDataProvider

  ''' <summary>
  ''' Tree grid rows for the item are invalidated before the hook runs, so the rows refresh even
  ''' when the hook throws. Lock and unlock events are not passed to item extenders.
  ''' </summary>
  Private Sub m_App_ItemLocked(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo) Handles m_App.ItemLocked
    InvalidateAllTreeGridRowsForItem(ItemID, boi)
    Try
      Me.OnServerEventItemLocked(ItemID, boi)
    Catch ex As Exception
    End Try
  End Sub

  Private Sub m_App_ItemUnlocked(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo) Handles m_App.ItemUnlocked
    InvalidateAllTreeGridRowsForItem(ItemID, boi)
    Try
      Me.OnServerEventItemUnlocked(ItemID, boi)
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Finds registry entries that arrive through the cache, either global ones or per-user ones, and
  ''' reports their GUID; deletions are handled in m_App_ItemDelete.
  ''' </summary>
  Private Sub m_App_CacheChanged(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo, ByVal delete As Boolean) Handles m_App.CacheChanged
    ' Cache Geändert
    ' Gerade neue Registry Einträge angekommen?
    If delete = False Then
      ' The two registry object IDs are looked up once, on the first event that needs them; 0
      ' means not yet looked up.
      If m_regEntID = 0 Then
        Try
          m_regEntID = Portal.GetItemIDbyGUID("02882bf2-23fd-4e01-9fc0-9371c9f81b7e")
          m_regUserEntID = Portal.GetItemIDbyGUID("e4d0ec4a-a166-4b54-94c8-e66de76da9cf")
        Catch ex As Exception
        End Try
        ' An ID that stays 0, because the lookup failed or found nothing, is stored as -1 so the
        ' next event skips the GUID lookup.
        If m_regEntID = 0 Then
          m_regEntID = -1
        End If
        If m_regUserEntID = 0 Then
          m_regUserEntID = -1
        End If
      End If
      If boi.ID = m_regEntID Then
        ' Ein Eintrag wurde geändert
        Dim itemGuid As String = Portal.Cache.GetItemGuid(ItemID)
        CallOnRegistryEntryChanged(itemGuid)
        Exit Sub
      End If
      If boi.ID = m_regUserEntID Then
        ' Ein User Eintrag wurde geändert
        Dim userID As String = Portal.Cache.GetItemText(ItemID, "[{UserRegistryEntry_User_ID}]")
        ' An empty user ID or "0" counts as a match as well, so such entries are reported to every
        ' user. Otherwise the text must parse as a Long equal to the current user's ID.
        If userID = "" OrElse userID = "0" OrElse CLng(userID) = Portal.User.ID Then
          ' Es wurde für diesen User ein RegistryEintrag geändert
          Dim RegGuidID As String = Portal.Cache.GetItemText(ItemID, "[{UserRegistryEntry_RegistryEntry_ID}]")
          ' Two-step lookup: the user entry's RegistryEntry_ID text is used as the cache key of
          ' the referenced entry, whose Item_Guid is then read and reported.
          RegGuidID = Portal.Cache.GetItemText(RegGuidID, "[{Item_Guid}]")
          CallOnRegistryEntryChanged(RegGuidID)
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' The hook's exceptions are swallowed so that the extenders are still called.
  ''' </summary>
  Private Sub m_App_CacheUpdateComplete() Handles m_App.CacheUpdateComplete
    Try
      Me.OnCacheUpdateComplete()
    Catch ex As Exception
    End Try
    Me.InvokeItemExtenderMethod("OnCacheUpdateComplete")
  End Sub

  Private Sub m_App_ItemCreated(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo) Handles m_App.ItemCreated
    Try
      Me.OnServerEventItemCreated(ItemID, boi)
    Catch ex As Exception
    End Try
    Me.InvokeItemExtenderMethod("OnServerEventItemCreated", ItemID, boi)
  End Sub

  Private Sub m_App_ItemUpdated(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo) Handles m_App.ItemUpdated
    Try
      Me.OnServerEventItemUpdated(ItemID, boi)
    Catch ex As Exception
    End Try
    Me.InvokeItemExtenderMethod("OnServerEventItemUpdated", ItemID, boi)
  End Sub

  ''' <summary>
  ''' The guards run in order: a zero ID, an item already marked deleted and invalid, and a missing
  ''' business object each end the handler before anything else runs.
  ''' </summary>
  Private Sub m_App_ItemDelete(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo) Handles m_App.ItemDelete
    If ItemID = 0 Then Exit Sub
    If m_Deleted AndAlso InvalidDefinition Then Exit Sub  ' Bereits verarbeitet
    If BusinessObject Is Nothing Then Exit Sub

    ' Das Item wurde gelöscht
    ' Gerade ein Registry Eintrag gelöscht?
    Try
      ' Same registry matching as m_App_CacheChanged, but by object GUID, since the cached IDs may
      ' not have been looked up yet. Any lookup failure is swallowed so that the rest of the
      ' handler still runs.
      If boi.GUID = "02882bf2-23fd-4e01-9fc0-9371c9f81b7e" Then
        ' Ein Eintrag wurde gelöscht
        Dim itemGuid As String = Me.Portal.GetItemGUIDbyID(ItemID)
        CallOnRegistryEntryChanged(itemGuid)
      ElseIf boi.GUID = "e4d0ec4a-a166-4b54-94c8-e66de76da9cf" Then
        ' Ein User Eintrag wurde gelöscht
        Dim userID As String = Me.Portal.Cache.GetItemText(ItemID, "[{UserRegistryEntry_User_ID}]")
        If userID = "" OrElse userID = "0" OrElse CLng(userID) = Me.Portal.User.ID Then
          ' Es wurde für diesen User ein RegistryEintrag gelöscht
          Dim RegGuidID As String = Me.Portal.Cache.GetItemText(ItemID, "[{UserRegistryEntry_RegistryEntry_ID}]")
          RegGuidID = Me.Portal.Cache.GetItemText(RegGuidID, "[{Item_Guid}]")
          CallOnRegistryEntryChanged(RegGuidID)
        End If
      End If
    Catch
    End Try

    ' Attachment cleanup runs only when the item is hosted.
    If boi.GUID = "5ca5cde0-907e-4ef8-833b-b7a5877682b8" OrElse boi.GUID = "d7cd96a8-bd8c-484f-a0ea-35bd005f9ab8" Then
      If Me.Host IsNot Nothing Then
        ' Es wurde ein Attachment gelöscht. Evtl ist es in der DMS Tabelle eingetragen
        Me.DeleteAttachmentInternal(ItemID)
      End If
    End If

    ' When the deleted item is this one, it is marked deleted and invalid; this pair is the guard
    ' at the top of the handler for later delete events. The host's toolbar and status bar are
    ' disabled and a history entry is added.
    If ItemID = Me.ID Then
      m_Deleted = True
      Me.InvalidDefinition = True
      If Me.Host IsNot Nothing Then
        Me.Host.ToolBar.Enabled = False
        Me.Host.StatusBar.Enabled = False
        Me.Host.AddHistoryEntry("", Me.GetCaptionByKey("ItemDeleted"), "delete")
      End If
    End If

    ' Unlike the attachment and self-delete steps, the hook and the extenders run for every delete
    ' that passes the guards.
    Try
      Me.OnServerEventItemDeleted(ItemID, boi)
    Catch ex As Exception
    End Try
    Me.InvokeItemExtenderMethod("OnServerEventItemDeleted", ItemID, boi)
  End Sub

  ''' <summary>
  ''' Item-event notifications are passed only to the overridable hooks, not to extenders.
  ''' </summary>
  Private Sub m_App_ItemEventCreated(ByVal e As ItemEventArgs) Handles m_App.ItemEventCreated
    Try
      Me.OnServerItemEventCreated(e)
    Catch ex As Exception
    End Try
  End Sub

  Private Sub m_App_ItemEventUpdated(ByVal e As ItemEventArgs) Handles m_App.ItemEventUpdated
    Try
      Me.OnServerItemEventUpdated(e)
    Catch ex As Exception
    End Try
  End Sub

  Private Sub m_App_ItemEventDeleted(ByVal e As ItemEventArgs) Handles m_App.ItemEventDeleted
    Try
      Me.OnServerItemEventDeleted(e)
    Catch ex As Exception
    End Try
  End Sub

  Private Sub m_Portal_ServerEventUpdateComplete() Handles m_Portal.ServerEventUpdateComplete
    Try
      Me.OnServerEventUpdateComplete()
    Catch ex As Exception
    End Try
    Me.InvokeItemExtenderMethod("OnServerEventUpdateComplete")
  End Sub

  ''' <summary>
  ''' Any change of the business object info marks the item's definition invalid.
  ''' </summary>
  Private Sub m_BusinessObjectInfo_Changed() Handles m_BusinessObjectInfo.Changed
    Me.InvalidDefinition = True
  End Sub


  ''' <summary>
  ''' Showing and hiding the host are reported as a visibility change, first to the item and then to
  ''' its extenders.
  ''' </summary>
  Private Sub m_Host_Show(sender As OblaTec.BW2Browser.Forms.Control) Handles m_Host.Show
    Me.OnVisibleChanged(True)
    Me.InvokeItemExtenderMethod("OnVisibleChanged", True)
  End Sub

  Private Sub m_Host_Hide(sender As OblaTec.BW2Browser.Forms.Control) Handles m_Host.Hide
    Me.OnVisibleChanged(False)
    Me.InvokeItemExtenderMethod("OnVisibleChanged", False)
  End Sub
  Protected Friend Property BrowseContext() As BrowseContext
    Get
      Return m_BrowseContext
    End Get
    Set(ByVal value As BrowseContext)
      m_BrowseContext = value
    End Set
  End Property
  ''' <summary>
  ''' Walks the Parent chain upward and returns True at the first BrowseLayoutItem; the item itself
  ''' is not tested.
  ''' </summary>
  Public Function IsBrowseWindow() As Boolean
    Dim parent As BusinessItem = Me.Parent
    While parent IsNot Nothing
      If TypeOf parent Is BrowseLayoutItem Then
        Return True
      End If
      parent = parent.Parent
    End While
    Return False
  End Function


  ''' <summary>Hiermit kann ein Bild angegeben werden, was zu diesem Fenster angezeigt wird.</summary>
  ''' <remarks>Bsp.: "Browse_Form" oder "BrowseTable" etc. Der Name muss in der App.Config als Image hinterlegt sein!</remarks>
  Public Overridable Property PictureKey() As String Implements IControlDataProvider.PictureKey
    Get
      ' Fallback order: the key set explicitly, then the business object's picture ID, then a
      ' default chosen by the item's type (first match wins), else Nothing.
      If Not String.IsNullOrEmpty(m_pictureKey) Then
        Return m_pictureKey
      End If
      If BusinessObject?.m_PictureID IsNot Nothing AndAlso BusinessObject.m_PictureID <> "" Then
        Return BusinessObject.m_PictureID
      End If

      If TypeOf Me Is BrowseItem Then
        Return "Browse_Form"
      ElseIf TypeOf Me Is BrowseLayoutItem Then
        Return "EditLayout_Browse"
      ElseIf TypeOf Me Is EditLayoutBusinessItem Then
        Return "EditLayout"
      End If

      Return Nothing
    End Get
    Set(ByVal Value As String)
      m_pictureKey = Value
    End Set
  End Property


  ''' <summary>Provides the possibility to define an custom browse action for the given object.</summary>
  ''' <param name="context">The execution context of browsing, including the object guid and search criterias.</param>
  ''' <returns>0 if no custom browse was executed, or the selected item id.</returns>
  ''' <remarks>If the custom browse returns an item id, the default browse operation is canceled.</remarks>
  Protected Overridable Function OnBrowseValue(context As BrowseContext) As Long
  End Function


  ''' <summary>
  ''' Provides the possibility to define an custom browse action for the given object.
  ''' </summary>
  ''' <param name="context">The execution context of browsing, including the object guid and search criterias.</param>
  ''' <returns>null if no custom browse was executed, or the selected item ids.</returns>
  ''' <remarks>If the custom browse returns item ids, the default browse operation is canceled.</remarks>
  Protected Overridable Function OnBrowse(context As BrowseContext) As Long()
    ' Returning Nothing tells DoBrowse to open its own browse dialog. Likewise, OnBrowseValue has
    ' no body, so it returns 0 and lets the browse go on.
    Return Nothing
  End Function

  ''' <summary>
  ''' Opens a dialog item created from the given GUID, seeded with the property's value, and copies
  ''' the result back depending on the dialog's Button property.
  ''' </summary>
  Public Sub SpecialBrowse(SpecialBrowseGUID As String, Prop As BusinessProperty)
    'Zunächst das spezielle Auswahlfenster öffnen
    ' Öffnet das Fenster
    Dim _BrowseItem As BusinessItem
    Try
      ' If creation fails, the error is traced and the method returns without changing the
      ' property.
      _BrowseItem = Me.CreateItem(SpecialBrowseGUID)
    Catch ex As Exception
      Me.Portal.Trace.BW2Trace(ex, Me)
      Exit Sub
    End Try
    If _BrowseItem Is Nothing Then Exit Sub
    Try
      Dim c As Control = FormHost.FocusControl
      _BrowseItem.Properties("Value").Value = Prop.Value
      _BrowseItem.ShowDialog()

      Dim comparevalue As Integer = -1
      comparevalue = _BrowseItem.Properties("Button").Value
      ' 1 copies the dialog's value back, 2 clears the property, and any other code leaves it as
      ' it was.
      Select Case comparevalue
        Case 1 ' OK
          Prop.Value = _BrowseItem.Properties("Value").Value
        Case 2 ' None
          Prop.Value = Nothing
      End Select
      _BrowseItem.Close()

      ' The control that had focus before the dialog is given focus again.
      FormHost.FocusControl = c
    Catch ex As Exception
      Try
        _BrowseItem.Close()
      Catch
      End Try
      ' The dialog item is closed on a best-effort basis before a general exception is raised.
      Throw New Exception("invalid BusinessItem")
    End Try

  End Sub


  ''' <param name="ButtonResult">Misc. Rückgabeinformation für "Ok", "Cancel", "None".</param>
  Public Function Browse(ByVal ObjectGUID As String, ByVal InValue As String, Optional ByVal Format As String = "", Optional ByVal ValidationRuleSQL As String = "", Optional ByRef ButtonResult As MessageBoxButton = MessageBoxButton.OK) As Long

    Return Browse("", ObjectGUID, InValue, Format, ValidationRuleSQL, ButtonResult)
  End Function
#Disable Warning IDE0060 ' Nicht verwendete Parameter entfernen
  ''' <summary>
  ''' The search text, format and restriction are placed in a context shown only if needed; a
  ''' nonzero OnBrowseValue result skips the dialog.
  ''' </summary>
  Public Function Browse(
      CurrentCaptionAddition As String,
      ObjectGUID As String,
      InValue As String,
      Format As String,
      ValidationRuleSQL As String,
      Optional ByRef ButtonResult As MessageBoxButton = MessageBoxButton.OK,
      Optional RecommendedFilters As List(Of SimpleSQLFilter) = Nothing) As Long
    Dim context As New BrowseContext()
    context.CurrentCaptionAddition = CurrentCaptionAddition
    context.BrowseGuid = ObjectGUID
    context.SearchText = InValue
    context.Format = Format
    context.RestrictionSQL = ValidationRuleSQL
    context.Show = ShowItemMode.ShowIfNeeded
    context.RecommendedFilter = RecommendedFilters

    Dim directID As Long = Me.OnBrowseValue(context)
    If directID <> 0 Then
      Return directID
    End If

    DoBrowse(context)
    ' ButtonResult is set only after DoBrowse. On the OnBrowseValue shortcut above it keeps the
    ' caller's value.
    ButtonResult = context.Button
    Return context.SelectedID
  End Function
#Enable Warning IDE0060 ' Nicht verwendete Parameter entfernen

  ''' <summary>
  ''' Same as the overload above, except that ShowAlways forces the dialog and no caption addition
  ''' or recommended filters are set.
  ''' </summary>
  Public Function Browse(ByVal ObjectGUID As String, ByVal InValue As String, ByVal Format As String, ByVal ValidationRuleSQL As String, ByVal ShowAlways As Boolean, Optional ByRef ButtonResult As MessageBoxButton = MessageBoxButton.OK) As Long
    Dim context As New BrowseContext()
    context.BrowseGuid = ObjectGUID
    context.SearchText = InValue
    context.Format = Format
    context.RestrictionSQL = ValidationRuleSQL
    If ShowAlways Then
      context.Show = ShowItemMode.Show
    Else
      context.Show = ShowItemMode.ShowIfNeeded
    End If

    Dim directID As Long = Me.OnBrowseValue(context)
    If directID <> 0 Then
      Return directID
    End If

    DoBrowse(context)
    ButtonResult = context.Button
    Return context.SelectedID
  End Function

  Public Function BrowseGetIDs(ByVal ObjectGUID As String, ByVal InValue As String, ByVal Format As String, ByVal ValidationRuleSQL As String, Optional ByVal ValidationRuleTable As String = "") As Long()

    'Für die häufige Anfrage auf das Events Objekt optimiert (mit Cache und ohne Browser-Open)
    '[{Advisor_Event_date_Compare}]_''!InRange(Event.Object.Scheduled,Now-30,Now)'_!!

    If InValue = "" AndAlso ValidationRuleTable = "" AndAlso Me.Portal.ConfigurationInfo.BusinessObjectInfos.Exists(ObjectGUID) Then
      ' Fast path that opens no browser: with no search text and no table, and a cache filter
      ' equal to the restriction SQL, the cached IDs are already the full answer. This holds only
      ' when the object has cached properties.
      Dim boi As BusinessObjectInfo = Me.Portal.ConfigurationInfo.BusinessObjectInfos.Item(ObjectGUID)
      If boi.CacheFilter = ValidationRuleSQL AndAlso boi.CachedProperties <> "" Then ' Ansonsten nicht korrekt!
        Return Me.Portal.Cache.GetCachedIDs(boi.ID)
      End If
    End If

    ' Otherwise a hidden browse asks for every matching ID. The result is whatever SelectedIDs
    ' DoBrowse leaves in the context.
    Dim Context As New BrowseContext()
    Context.BrowseGuid = ObjectGUID
    Context.SearchText = InValue
    Context.Format = Format
    Context.RestrictionSQL = ValidationRuleSQL
    Context.ValidationRuleTable = ValidationRuleTable
    Context.Show = ShowItemMode.Hidden
    Context.GetAllIDs = True

    DoBrowse(Context)
    Return Context.SelectedIDs
  End Function

  ''' <summary>
  ''' Returns False when the user cancels or a module license cannot be leased, and True otherwise;
  ''' the selection itself is written into the context.
  ''' </summary>
  Public Function DoBrowse(context As BrowseContext) As Boolean
    ' The license lease is attempted only for visible browses on the WinForms UI thread. A
    ' LicenseException shows a message and ends the browse.
    If context.Show <> ShowItemMode.Hidden Then
      If Application.OnWinFormsUIThread Then
        Try
          ClientLicenseChecker.Instance.LeaseObject(Portal.GetItemIDbyGUID(context.BrowseGuid), True)
        Catch ex As LicenseException
          Dim msg As String = String.Format(GetCaptionByKey("ModuleLicenseLeaseFailed"), ex.GetModuleName(Me.Portal))
          ShowInformation(Of IInteractive)(msg, "Error", True, Nothing)
          Return False
        End Try
      End If
    End If

    ' IDs from the OnBrowse override replace the dialog. An empty array leaves the selection
    ' unchanged, and the return value then depends only on the context's current button.
    Dim results As Long() = OnBrowse(context)
    If results IsNot Nothing Then
      If results.Length > 0 Then
        If context.AllowMultiSelect Then
          context.SelectedID = results.First()
          context.SelectedIDs = results.Clone
        Else
          ' In single-select mode an override may return at most one ID; more than one throws.
          If results.Length > 1 Then
            Throw New InvalidOperationException("OnBrowse operation returned multiple ids, but the browse context prohibits multiple selection")
          End If
          context.SelectedID = results(0)
          context.SelectedIDs = Nothing
        End If
      End If
      Return context.Button <> Forms.MessageBoxButton.Cancel
    End If

    ' Quotes are removed, one pass of double-space collapsing is done, and apostrophes are doubled
    ' for SQL.
    context.SearchText = context.SearchText.Replace("""", "").Replace("  ", " ").Replace("'", "''")
    Dim _SearchText As New Text.StringBuilder
    ' Each non-empty word gets a trailing "*" unless it already has a wildcard. Example: "O'Neil
    ' sm?th" becomes "O''Neil* sm?th".
    For Each Str As String In context.SearchText.Split(New Char() {" "c})
      Dim STR2 As String = Str.Trim()
      If STR2.Length <> 0 Then
        If _SearchText.Length > 0 Then
          _SearchText.Append(" ")
        End If
        _SearchText.Append(STR2)
        If Not (STR2.IndexOfAny(New Char() {"*"c, "?"c}) >= 0) Then
          _SearchText.Append("*")
        End If
      End If
    Next
    context.SearchText = _SearchText.ToString()
    Dim _Item As BrowseItem = Me.CreateBrowseItem()
    _Item.SetBrowseGUID(context.BrowseGuid, context.RestrictionSQL, context.SearchText, context.ValidationRuleTable)
    ' SelectedIDs take precedence over SelectedID for preselection; a SelectedID of 0 preselects
    ' nothing.
    If context.SelectedIDs IsNot Nothing Then
      _Item.m_DefaultSelectedIDs = context.SelectedIDs
    ElseIf context.SelectedID <> 0 Then
      _Item.Properties.Item("ID_Value").Value = context.SelectedID
    End If
    _Item.CurrentCaptionAddition = context.CurrentCaptionAddition
    _Item.BrowseContext = context
    _Item.FindFormat = context.Format 'Eigentlich sollte das Format direkt an das Browse Item gehen um die Localization des Formates auch zu erlauben!
    _Item.m_ReplaceTable = context.InTable
    _Item.AllowMultiSelect = context.AllowMultiSelect
    _Item.SetButtonCaptions(context.OkButtonCaptionKey, context.CancelButtonCaptionKey, context.NoneButtonCaptionKey)
    Dim lostFocus As Forms.Control = FormHost.FocusControl
    ' Only ShowItemMode.Show calls ShowDialog without arguments; ShowIfNeeded and Hidden both pass
    ' True.
    If context.Show = ShowItemMode.Show Then
      _Item.ShowDialog()
    Else
      _Item.ShowDialog(True)
    End If


    ' The results are read before Close, and the context is detached from the item before the
    ' close.
    Dim intResult As Integer = _Item.Properties.Item("Button").Value
    Dim lngResult As Long = _Item.Properties.Item("ID_Value").Value
    Dim resultIDs As String = _Item.Properties.Item("Selected_IDs").Value

    _Item.BrowseContext = Nothing
    _Item.Close()

    ' A GetAllIDs browse returns True here without writing the button or the IDs read above into
    ' the context.
    If context.GetAllIDs Then
      Return True
    End If
    ' Button codes: 0 is Cancel, 2 resets the selection to 0 and Nothing, and any other value
    ' counts as OK.
    If intResult = 0 Then ' Cancel
      context.Button = MessageBoxButton.Cancel
    ElseIf intResult = 2 Then ' No / Reset
      lngResult = 0
      context.Button = MessageBoxButton.No
      context.SelectedID = lngResult
      context.SelectedIDs = Nothing
    Else
      context.Button = MessageBoxButton.OK
      If context.AllowMultiSelect Then
        ' Entries that are not numeric become 0, so "12,x,7" gives {12, 0, 7}, and an empty string
        ' gives {0}. In multi-select mode only SelectedIDs is set; in single-select mode only
        ' SelectedID is set.
        Dim items As String() = Split(resultIDs, ",")
        Dim lresults(items.GetUpperBound(0)) As Long
        For i As Integer = 0 To items.GetUpperBound(0)
          If IsNumeric(items(i)) Then
            lresults(i) = CLng(items(i))
          Else
            lresults(i) = 0
          End If
        Next
        context.SelectedIDs = lresults
      Else
        context.SelectedID = lngResult
      End If
    End If
    ' Focus returns to the saved control only on this path; the GetAllIDs return above skips it.
    FormHost.FocusControl = lostFocus
    Return context.Button <> MessageBoxButton.Cancel
  End Function

  ''' <summary>
  ''' Because InValue is a Long, this call resolves to the Long overload below, with Filter as the
  ''' restriction SQL.
  ''' </summary>
  Public Function Browse(ByVal ObjectGUID As String, Optional ByVal InValue As Long = 0, Optional ByVal Filter As String = "", Optional ByVal ValidationRuleTable As String = "", Optional ByRef ButtonResult As MessageBoxButton = MessageBoxButton.OK) As Long
    Return Browse("", ObjectGUID, InValue, Filter, ValidationRuleTable, ButtonResult)
  End Function
  ''' <summary>
  ''' Preselects InValue and leaves the show mode at the context's default. After a cancel, the
  ''' returned ID is still InValue, since DoBrowse leaves SelectedID untouched.
  ''' </summary>
  Public Function Browse(
      CurrentCaptionAddition As String,
      ObjectGUID As String,
      InValue As Long,
      ValidationRuleSQL As String,
      ValidationRuleTable As String,
      Optional ByRef ButtonResult As MessageBoxButton = MessageBoxButton.OK,
      Optional RecommendedFilter As List(Of SimpleSQLFilter) = Nothing) As Long
    Dim context As New BrowseContext()
    context.CurrentCaptionAddition = CurrentCaptionAddition
    context.BrowseGuid = ObjectGUID
    context.SelectedID = InValue
    context.RecommendedFilter = RecommendedFilter
    context.RestrictionSQL = ValidationRuleSQL
    context.ValidationRuleTable = ValidationRuleTable
    DoBrowse(context)
    ButtonResult = context.Button
    Return context.SelectedID
  End Function

  ''' <summary>Browse-List (Item ist die Chef-Item!)</summary>
  ''' <remarks>ID-Objekt mit eigener Liste (Browse)</remarks>
  Public Sub BrowseList(ByVal Prop As BusinessProperty, Optional ByVal ListI As ListItems = Nothing)
    ' Read-only properties are never browsed.
    If Prop IsNot Nothing AndAlso Prop.ReadOnly Then Exit Sub
    Dim _Itm As BrowseMultiSelectItem = Me.CreateBrowseMultiSelectItem()
    _Itm.ShowAsTable = True ' True !

    Dim _List As ListItems

    ' The dialog works on a clone, so the source list's selection is not changed by this method.
    If ListI Is Nothing Then
      _List = CType(Prop.ListItems.Clone, ListItems)
    Else
      _List = CType(ListI.Clone, ListItems)
    End If

    ' Only the first item whose key matches the current value is preselected. String and GUID keys
    ' are compared as strings, ignoring case, and other types use Equals.
    If Prop IsNot Nothing AndAlso Prop.Value IsNot Nothing Then
      For I As Integer = 0 To _List.Count - 1
        If Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tString OrElse
            Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tGUID Then
          If Not String.Equals(CStr(_List.Item(I).Key), CStr(Prop.Value), StringComparison.InvariantCultureIgnoreCase) Then Continue For
          _List.Item(I).Selected = True
          Exit For
        Else
          If _List.Item(I).Key.Equals(Prop.Value) Then
            _List.Item(I).Selected = True
            Exit For
          End If
        End If
      Next
    End If

    _Itm.SetBrowseInfo(_List, Me.BusinessSolution.GUID)

    Dim lostFocus As Forms.Control = FormHost.FocusControl
    _Itm.ShowDialog()

    Dim comparevalue As Integer = _Itm.Properties.Item("Button").Value
    _Itm.Close()
    FormHost.FocusControl = lostFocus

    ' 1 with a selection stores the selected key, 2 clears the value, and cancel leaves it
    ' unchanged.
    If Prop IsNot Nothing Then
      If comparevalue = 1 AndAlso _List.SelectedItem IsNot Nothing Then
        Prop.Value = _List.SelectedItem.Key
      ElseIf comparevalue = 2 Then
        Prop.Value = Nothing
      End If
    End If
  End Sub

  ''' <summary>Browse-List (Item ist die Chef-Item!)</summary>
  ''' <remarks>ID-Objekt mit eigener Liste (Browse)</remarks>
  Public Function BrowseList(ByVal List As ListItems) As Object

    Dim _Itm As BrowseMultiSelectItem = Me.CreateBrowseMultiSelectItem()
    _Itm.ShowAsTable = True ' True !

    Dim _List As ListItems = CType(List.Clone, ListItems)
    _Itm.SetBrowseInfo(_List, Me.BusinessSolution.GUID)

    Dim c As Control = FormHost.FocusControl
    _Itm.ShowDialog()
    Dim res As Integer = _Itm.Properties.Item("Button").Value
    _Itm.Close()
    FormHost.FocusControl = c

    ' Without OK and a selection, the function returns Nothing, the default for Object.
    If res = 1 AndAlso _List.SelectedItem IsNot Nothing Then
      Return _List.SelectedItem.Key
    End If
  End Function


  ''' <summary>
  ''' Edits a clone of the property's list and copies the selection flags back only after OK.
  ''' </summary>
  Public Sub BrowseMultiSelect(ByVal Prop As BusinessProperty)
    If Not Prop.ReadOnly Then
      Dim _Itm As BrowseMultiSelectItem = Me.CreateBrowseMultiSelectItem()

      Dim _List As ListItems = CType(Prop.ListItems.Clone, ListItems)
      _Itm.SetBrowseInfo(_List, Me.BusinessSolution.GUID)

      Dim c As Control = FormHost.FocusControl
      _Itm.ShowDialog()
      Dim comparevalue As Integer = _Itm.Properties.Item("Button").Value
      _Itm.Close()
      FormHost.FocusControl = c

      If comparevalue = 1 Then
        Dim oldvalue As Object = Prop.Value
        ' m_OnFill is set around the bulk update and cleared afterwards, and the change is then
        ' raised once.
        Prop.m_OnFill = True ' Kein Set-Call !
        For I As Integer = 0 To Prop.ListItems.Count - 1
          Prop.ListItems.Item(I).Selected = _List.GetItem(Prop.ListItems.Item(I).Key).Selected
        Next
        Prop.m_OnFill = False

        ' Values are compared by reference, so a change is raised only when Prop.Value returns a
        ' different object than before.
        If oldvalue IsNot Prop.Value Then
          Prop.m_Changed = True
          Prop.RaiseValueChange()
        End If
      ElseIf comparevalue = 2 Then
        Dim oldvalue As Object = Prop.Value
        Prop.m_OnFill = True ' Kein Set-Call !
        Prop.ListItems.ClearSelection()
        Prop.m_OnFill = False

        If oldvalue IsNot Prop.Value Then
          Prop.m_Changed = True
          Prop.RaiseValueChange()
        End If
      End If
    End If

  End Sub

  ''' <summary>
  ''' Unlike the other list browses, this one changes the passed List directly: all flags are
  ''' cleared, then each InValues key is selected.
  ''' </summary>
  Public Function BrowseMultiSelect(ByVal List As ListItems, ByVal InValues() As Object) As Object()

    Dim _Itm As BrowseMultiSelectItem = Me.CreateBrowseMultiSelectItem()

    For I As Integer = 0 To List.Count - 1
      List.Item(I).Selected = False
    Next
    If InValues IsNot Nothing Then
      For I As Integer = 0 To InValues.GetUpperBound(0)
        List.GetItem(InValues(I)).Selected = True
      Next
    End If
    _Itm.SetBrowseInfo(List, Me.BusinessSolution.GUID)

    Dim c As Control = FormHost.FocusControl
    _Itm.ShowDialog()
    Dim res As Integer = _Itm.Properties.Item("Button").Value
    _Itm.Close()
    FormHost.FocusControl = c

    Dim ai As New ArrayList

    ' OK returns the selected keys, 0 returns Nothing, and any other code returns an empty array.
    If res = 1 Then
      If List.Type = ListItems.ListItemsType.SingleSelect Then
        If List.SelectedItem IsNot Nothing Then ai.Add(List.SelectedItem.Key)
      Else ' Multi
        For I As Integer = 0 To List.Count - 1
          If List(I).Selected Then
            ai.Add(List(I).Key)
          End If
        Next
      End If
    ElseIf res = 0 Then
      ' Abbrechen
      Return Nothing
    End If
    Return ai.ToArray()
  End Function

  ''' <summary>
  ''' The table reaches the browse item through InTable, and the initial IDs are preselected through
  ''' SelectedIDs.
  ''' </summary>
  Friend Function BrowseMultiSelect(Table As Table,
                                    RestrictionSQL As String,
                                    Optional InValues As Long() = Nothing,
                                    Optional ByRef ButtonResult As MessageBoxButton = MessageBoxButton.OK) As Long()

    Dim TableObjectID As String = "28085b7a-40ae-44c7-bdf7-f9c1a6e0e78b"
    Dim context As New BrowseContext()
    context.BrowseGuid = TableObjectID
    context.SelectedIDs = InValues
    context.RestrictionSQL = RestrictionSQL
    context.AllowMultiSelect = True
    context.InTable = Table
    DoBrowse(context)
    ButtonResult = context.Button
    ' After a cancel, DoBrowse does not change SelectedIDs, so the caller gets its InValues back.
    Return context.SelectedIDs

  End Function

End Class
End Namespace
