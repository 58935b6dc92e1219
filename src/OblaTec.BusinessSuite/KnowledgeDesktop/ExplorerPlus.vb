' Extends the base explorer into the main explorer. The view tree is narrowed to the page chosen
' in a "MainTabs" menu, and a second "TGViewsFavorites" tree grid is added under the main
' "TGViews" grid. The last selection, current page and startup view are kept in user settings.
' Favorites are persisted in a registry entry as a semicolon-separated GUID list and cached as
' comma-separated item IDs: GetFavoritesIDs and SetFavoritesIDs convert between the two, and
' RefreshFavoritesGrid builds the table that the favorites grid receives through its
' RefreshingData event. OnLayout restores the page, UpdateExplorerViewFilter builds the tabs and
' favorites grid, and OnLayoutComplete restores the active grid and may offer to switch off email
' auto-reply.
Imports System.Drawing
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BusinessSuite.KnowledgeDesktopUtils
Imports Nortavex.Utils

Namespace KnowledgeDesktop
Public Class ExplorerPlus
    Inherits Explorer

#Region "Class members"
    ''' <summary>
    ''' Set while the favorites grid's RefreshingData event is being answered, so that any control
    ''' event raised meanwhile returns from OnControlEvent at once.
    ''' </summary>
    Private m_IgnoreControlEvents As Boolean = False
    ''' <summary>
    ''' Declared WithEvents so the portal's ItemReadChanged reaches this explorer; assigning it in
    ''' OnCreate hooks the handler and setting it to Nothing in OnDispose unhooks it.
    ''' </summary>
    Private WithEvents m_Portal As OblaTec.BW2Browser.Portal
    ''' <summary>
    ''' Menu keys are used both when registering the items in OnCreate and when dispatching clicks
    ''' in OnMenuItemClickInternal, so both places must use the same constant.
    ''' </summary>
    Private Const MenuForSetStartupViewItem As String = "MenuForSetStartupViewItem"
    Private Const MenuForResetStartupViewItem As String = "MenuForResetStartupViewItem"
    Private Const CaptionForSetStartupViewItem As String = "SetStartupView"
    Private Const CaptionForResetStartupViewItem As String = "ResetStartupView"
    ''' <summary>
    ''' User-settings key holding "pageID;viewID", written by the set-startup menu item, removed by
    ''' the reset item and read in OnLayoutComplete.
    ''' </summary>
    Private Const UserSettingsForStartupViewItem As String = "StartupViewItem"
#End Region

#Region "Create/Dispose"
    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()

        ' Items are registered once here and later looked up by key when popup menus are built in
        ' OnControlEvent.
        Menus.Add("AddToFavoritesGrid", "AddToFavorites", "favorites", "AddToFavorites")
        Menus.Add("RemoveFromFavoritesGrid", "RemoveFromFavorites", "genfavouritesremove", "RemoveFromFavorites")
        Menus.Add(MenuForSetStartupViewItem, CaptionForSetStartupViewItem, "GenHome", CaptionForSetStartupViewItem)
        Menus.Add(MenuForResetStartupViewItem, CaptionForResetStartupViewItem, "GenHomeReset", CaptionForResetStartupViewItem)

        ' Assigning the WithEvents field is what attaches m_Portal_ItemReadChanged to the portal.
        m_Portal = Me.Portal
    End Sub
    Protected Overrides Sub OnDispose()
        m_Portal = Nothing

        MyBase.OnDispose()
    End Sub

    ''' <summary>
    ''' Only a change to the read state triggers work; the follow-up runs on a thread-pool thread so
    ''' the portal event returns immediately, with the portal and id captured by the lambda.
    ''' </summary>
    Private Sub m_Portal_ItemReadChanged(id As Long) Handles m_Portal.ItemReadChanged
        If m_Portal.IsItemRead(id) Then
            Threading.ThreadPool.QueueUserWorkItem(
                Sub()
                    OblaTec.BusinessSuite.Activities.EmailBase.Portal_ItemReadChanged(Me.m_Portal, id)
                End Sub)

        End If
    End Sub

#End Region

#Region "Explorer Data/Views etc"
    ''' <summary>
    ''' Only runs in interactive sessions. Keeps every descendant of the current page
    ''' m_ExplorerViewFilterID, excluding the page row itself, and lifts the page's direct children
    ''' to the top level. Example: page 10 with children 11 and 12 and grandchild 13 leaves rows 11,
    ''' 12 and 13; 11 and 12 get parent 0, 13 keeps parent 11, and row 10 and all other pages' rows
    ''' are deleted.
    ''' </summary>
    Protected Overrides Sub OnBeforeRefreshingViewData(t As Table)
        If Not Me.Application.Interactive Then Return
        ' Only MainExplorerPage items (and their children) should be visible.
        Dim hTool As HierarchicalTableTool = New HierarchicalTableTool(Portal, t, "View_ID", "View_Parent_View_ID", "View_Order")


        ' Used only as a set of allowed View_IDs; the stored value 1 is never read.
        Dim validIds As New Hashtable()
        Dim recurisiveChildren As Long() = hTool.CollectChildrenExclusiveRecursive({m_ExplorerViewFilterID})
        For Each childId As Long In recurisiveChildren
            validIds(childId) = 1
        Next

        ' Move children to the top level. This will ensure they will be rendered in the treegrid
        Dim children As Long() = hTool.CollectChildrenExclusive({m_ExplorerViewFilterID})
        ' The allowed set was collected before reparenting, so lifting children to parent 0 does
        ' not change which rows survive.
        For Each id As Long In children
            hTool.SetValue(id, "View_Parent_View_ID", 0)
        Next

        ' Remove all invalid ids.
        For r As Integer = t.RowCount - 1 To 0 Step -1
            If Not validIds.ContainsKey(CLng(t.GetValue(r, "View_ID"))) Then
                t.DeleteRow(r)
            End If
        Next
        DeleteDuplicates(t)
    End Sub
    Public Overrides Function IsMainExplorer() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The company helpers below pass straight through to the CurrentCompanySelectorCache
    ''' singleton, so the setters change the value every other user of that instance sees.
    ''' </summary>
    Function GetUserCompanyList() As List(Of KeyValuePair(Of Integer, String))
        Return CurrentCompanySelectorCache.Instance.GetCompanyList()
    End Function

    Function GetUserCompanySiteList(CompanyId As Integer) As List(Of KeyValuePair(Of Integer, String))
        Return CurrentCompanySelectorCache.Instance.GetCompanySiteList(CompanyId)
    End Function

    Function GetUserCompany() As Integer
        Return CurrentCompanySelectorCache.Instance.CurrentUserCompany
    End Function

    Function GetUserCompanySite() As Integer
        Return CurrentCompanySelectorCache.Instance.CurrentUserCompanySite
    End Function

    Sub SetUserCompany(CompanyId As Integer)
        CurrentCompanySelectorCache.Instance.CurrentUserCompany = CompanyId
    End Sub

    Sub SetUserCompanySite(CompanySiteId As Integer)
        CurrentCompanySelectorCache.Instance.CurrentUserCompanySite = CompanySiteId
    End Sub

    Function UserCompanySelectionEnabled() As Boolean
        Return CurrentCompanySelectorCache.Instance.Enabled
    End Function

    ''' <summary>
    ''' The base refresh runs first, then the tab menu and favorites grid are rebuilt, and only then
    ''' the favorites table, so RefreshFavoritesGrid can find a grid ConfigureFavoritesLayout has
    ''' just created.
    ''' </summary>
    Public Overrides Sub OnRefreshExplorer()
        MyBase.OnRefreshExplorer()
        UpdateExplorerViewFilter()
        RefreshFavoritesGrid()
    End Sub
    ''' <summary>
    ''' Handles events in stages: a shared SelectionChanged check for both grids, grid-specific
    ''' handling, the base handler, and finally restoring the stored selection into TGViews'
    ''' RefreshingData after the base has processed it.
    ''' </summary>
    Protected Overrides Sub OnControlEvent(sender As Forms.Control, e As Forms.ControlEventArg)
        ' Returning here also skips MyBase.OnControlEvent, so in non-interactive sessions or while
        ' m_IgnoreControlEvents is set the base handler never sees the event.
        If Not Me.Application.Interactive OrElse Me.m_IgnoreControlEvents Then Return

        If sender.Name = "TGViews" OrElse sender.Name = "TGViewsFavorites" Then
            ' Master-Detail for sub-tabs ( in the header bar )
            If e.Name = "SelectionChanged" Then
                ' Zero stands for "no business item in the content host", so a row whose object
                ' and item IDs are both zero counts as matching an empty host.
                Dim formHostBOID As Long = 0
                Dim formHostBIID As Long = 0
                Dim formHost As FormHost = Me.ContentHost
                If Not formHost Is Nothing AndAlso Not formHost.BusinessItem Is Nothing Then
                    formHostBOID = formHost.BusinessItem.BusinessObject.ID
                    formHostBIID = formHost.BusinessItem.ID
                End If

                Dim myView As TreeGrid = CType(sender, TreeGrid)
                Dim tgViewsViewBOID As Long = myView.InnerTable.GetValue("View_Overview_BusinessObject_ID")
                Dim tgViewsViewBIID As Long = myView.InnerTable.GetValue("View_Open_Item_ID")
                ' When the selected row points to a different object or item than the host shows,
                ' a user click that is not already followed by SelectRow raises one, so the
                ' content follows the selection. Example: host shows object 5 item 100, row has
                ' object 5 item 0, so SelectRow is raised.
                If tgViewsViewBOID <> formHostBOID OrElse tgViewsViewBIID <> formHostBIID Then
                    If CBool(e.Argument("ClickedByUser")) AndAlso Not CBool(e.Argument("FollowsSelectRowEvent")) Then
                        ' Fire the Selectrow:
                        myView.Container.RaiseControlEvent(myView, New Forms.ControlEventArg("SelectRow", Nothing))
                    End If
                End If
            End If
        End If

        Select Case sender.Name
            Case "TGViews"
                If e.Name = "SelectRow" Then
                    Dim myView As TreeGrid = CType(sender, TreeGrid)
                    ' Only the active grid draws focus highlighting; the favorites grid is
                    ' switched to unfocused drawing and repainted so just one grid looks selected.
                    If myView.Active Then
                        myView.IgnoreFocusDisplay = False
                        Dim tgFav As TreeGrid = GetFavoritesGrid()
                        ' force the focus on this grid. 
                        If Not tgFav Is Nothing AndAlso Not tgFav.IgnoreFocusDisplay Then
                            tgFav.IgnoreFocusDisplay = True
                            tgFav.InvalidateDisplay()
                        End If
                        ' Exit Select leaves only this Select block, so the base handler below
                        ' still runs even when no row is selected.
                        If myView.SelectedItemID = 0 Then
                            Exit Select
                        End If

                        ' Per-page key "LastSelectionID:<pageID>", read back by
                        ' GetUserSettingsSelectedIDs when TGViews refreshes its data.
                        Me.UserSettings.SetValue($"LastSelectionID:{m_ExplorerViewFilterID}", myView.SelectedItemID)
                        Me.UserSettings.SetValue("LastSelectionControlName", "TGViews")

                    End If
                Else
                    ' "Add to favorites" is offered only when favorites are enabled, the current
                    ' row is a View item and it is not already a favorite; the two startup-view
                    ' entries are always appended.
                    If TypeOf e Is TreeGrid.OnShowPopupMenu Then
                        Dim e2 As TreeGrid.OnShowPopupMenu = CType(e, TreeGrid.OnShowPopupMenu)
                        If (FavoritesEnabled()) Then
                            Dim vid As Long = GetCurrentViewID()
                            If Portal.Cache.GetItemBOID(vid) = Nortavex.Business.Constants.Common.Objects.View.Id Then
                                ' FavoriteExists fills IDs through ByRef; here only its Boolean
                                ' result is used.
                                Dim IDs As String = ""
                                If Not FavoriteExists(vid, IDs) Then
                                    e2.MenuBar.AddSeparator()
                                    e2.MenuBar.Add(Menus("AddToFavoritesGrid"))
                                End If
                            End If
                        End If
                        e2.MenuBar.AddSeparator()
                        e2.MenuBar.Add(Menus(MenuForSetStartupViewItem))
                        e2.MenuBar.Add(Menus(MenuForResetStartupViewItem))
                    End If
                End If
            Case "TGViewsFavorites"
                ' The favorites grid is handed the prebuilt m_favTable and the event marked
                ' handled; when m_favTable is still Nothing the event passes to the base handler
                ' unchanged.
                If TypeOf e Is TreeGrid.RefreshingData Then
                    ' Only rebuild the grid when the content of the grid changes.
                    m_IgnoreControlEvents = True
                    ' Try/Finally guarantees the ignore flag is cleared even if building the event
                    ' data throws.
                    Try
                        If Not m_favTable Is Nothing Then
                            Dim er2 As TreeGrid.RefreshingData = CType(e, TreeGrid.RefreshingData)
                            er2.Table = m_favTable
                            er2.SelectedIDs = GetUserSettingsFavoritesSelectedIDs()
                            e.Handled = True
                        End If
                    Finally
                        m_IgnoreControlEvents = False
                    End Try
                Else
                    If e.Name = "SelectRow" Then
                        Dim myView As TreeGrid = CType(sender, TreeGrid)
                        If myView.Active Then
                            myView.IgnoreFocusDisplay = False
                            ' Mirror of the TGViews branch: the main grid switches to unfocused
                            ' drawing so only the favorites grid shows the focus.
                            Dim baseTreeGrid As TreeGrid = CType(Me.Host.Control("TGViews"), TreeGrid)
                            ' Set proper focus to simluate the proper coloring. 
                            If Not baseTreeGrid.IgnoreFocusDisplay Then
                                baseTreeGrid.IgnoreFocusDisplay = True
                                baseTreeGrid.InvalidateDisplay()
                            End If

                            Dim openItemID As Long = 0
                            ' The column may be absent from the favorites table, in which case no
                            ' item is opened beyond the view itself.
                            If myView.InnerTable.Columns.Exists("View_Open_Item_ID") Then
                                openItemID = myView.InnerTable.GetValue("View_Open_Item_ID")
                            End If


                            If myView.SelectedItemID = 0 Then
                                Exit Select
                            End If

                            ' Favorites use the unsuffixed "LastSelectionID" key because the
                            ' favorites list is the same on every page;
                            ' GetUserSettingsFavoritesSelectedIDs reads it back.
                            Me.UserSettings.SetValue("LastSelectionID", myView.SelectedItemID)
                            Me.UserSettings.SetValue("LastSelectionControlName", "TGViewsFavorites")

                            Try
                                Dim runTimeCreateSubStructure As Long = 0
                                ' Any failure reading the column leaves the substructure value at
                                ' 0.
                                Try
                                    If myView.InnerTable.Columns.Exists("RunTimeCreateSubStructure") Then
                                        runTimeCreateSubStructure = myView.InnerTable.GetValue("RunTimeCreateSubStructure")
                                    End If
                                Catch
                                End Try
                                Dim formHost As FormHost = Me.ContentHost
                                If Not formHost Is Nothing Then
                                    ' Opens the selected view in the content host with its
                                    ' overview object, optional item, substructure value and
                                    ' user-filter flag; a BW2SecurityException from this is only
                                    ' traced, not shown.
                                    KnowledgeDesktop.ExplorerView.OpenInHost(Me, formHost, myView.SelectedItemID, myView.InnerTable.GetValue("View_Overview_BusinessObject_ID"), openItemID, runTimeCreateSubStructure, "", "", CType(myView.InnerTable.GetValue("View_AllowUserFilter"), Boolean))
                                    OnAfterViewSelected(formHost)
                                End If

                            Catch ex As OblaTec.BW2Global.BW2SecurityException
                                Portal.Trace.Log(ex, Me)
                            End Try
                        End If
                    Else
                        If TypeOf e Is TreeGrid.OnShowPopupMenu Then
                            If FavoritesEnabled() Then
                                Dim viewId As Long = 0
                                Dim grid As TreeGrid = CType(sender, TreeGrid)
                                If grid.InnerTable.Columns.Exists("View_ID") Then
                                    viewId = grid.InnerTable.GetValue("View_ID")
                                End If
                                ' Rows without a View_ID and the "today" favorite never get the
                                ' remove entry; SetFavoritesIDs also never persists the today
                                ' GUID.
                                If viewId <> 0 AndAlso viewId <> m_favTodayID Then
                                    Dim e2 As TreeGrid.OnShowPopupMenu = CType(e, TreeGrid.OnShowPopupMenu)
                                    e2.MenuBar.AddSeparator()
                                    e2.MenuBar.Add(Menus("RemoveFromFavoritesGrid"))
                                End If
                            End If
                        Else
                            ' After new favorites data is loaded the grid's row count may differ,
                            ' so both grids are laid out again.
                            If TypeOf e Is TreeGrid.AfterRefreshingData Then
                                Dim baseTreeGrid As TreeGrid = CType(Me.Host.Control("TGViews"), TreeGrid)
                                Dim favoritesTreeGrid As TreeGrid = CType(Me.Host.Control("TGViewsFavorites"), TreeGrid)
                                ResizeFavorites(baseTreeGrid, favoritesTreeGrid)
                            End If
                        End If
                    End If
                End If


        End Select
        ' The base handler runs after this class's handling and therefore sees the Handled flag
        ' and table already set on RefreshingData.
        MyBase.OnControlEvent(sender, e)
        Select Case sender.Name
            Case "TGViews"
                ' Set after the base call, so the selection the TGViews RefreshingData event
                ' carries on return is the one stored for the current page.
                If TypeOf e Is TreeGrid.RefreshingData Then
                    Dim er2 As TreeGrid.RefreshingData = CType(e, TreeGrid.RefreshingData)
                    er2.SelectedIDs = GetUserSettingsSelectedIDs(m_ExplorerViewFilterID)
                End If
        End Select
    End Sub

    Protected Overrides Sub OnMenuItemClickInternal(sender As Tools.MenuItem, Button As System.Windows.Forms.MouseButtons)
        ' The base menu handling always runs first; the branches below only add behaviour for this
        ' explorer's own keys.
        MyBase.OnMenuItemClickInternal(sender, Button)
        If sender.Key = "AddToFavoritesGrid" Then
            Try
                Dim vid As Long = GetCurrentViewID()
                ' Zero means TGViews had no current row or no View_ID column, so nothing is added.
                If vid <> 0 Then
                    Dim IDs As String = ""
                    If Not FavoriteExists(vid, IDs) Then
                        If IDs <> "" Then
                            IDs &= ","
                        End If
                        ' Example: existing IDs "12,40" and current view 7 give "12,40,7", which
                        ' SetFavoritesIDs converts to GUIDs, persists and shows.
                        IDs &= vid
                        SetFavoritesIDs(IDs)
                    End If
                End If
            Catch
                ' Error is unimportant.
            End Try
        ElseIf sender.Key = MenuForSetStartupViewItem Then
            ' set startup view
            Try
                Dim vid As Long = GetCurrentViewID()
                If vid <> 0 Then
                    ' Stored as "pageID;viewID"; page 3 with view 17 gives "3;17".
                    Dim settingValue = String.Join(";", New Object() {m_ExplorerViewFilterID, vid})
                    Me.UserSettings.SetValue(UserSettingsForStartupViewItem, settingValue)
                End If
            Catch
                ' Error is unimportant.
            End Try
        ElseIf sender.Key = MenuForResetStartupViewItem Then
            ' reset startup view
            Try
                Dim vid As Long = GetCurrentViewID()
                If vid <> 0 Then
                    ' The startup setting is removed whichever view is current; the view ID only
                    ' gates that a row is selected.
                    Me.UserSettings.RemoveValue(UserSettingsForStartupViewItem)
                End If
            Catch
                ' Error is unimportant.
            End Try
        ElseIf sender.Key = "RemoveFromFavoritesGrid" Then
            Try
                ' Removal works on the favorites grid's current row, not on TGViews.
                If m_FavoritesTG.InnerTable.Columns.Exists("View_ID") Then
                    Dim vid As Long = m_FavoritesTG.InnerTable.GetValue("View_ID")
                    If vid <> 0 Then
                        Dim IDs As String = ""
                        If FavoriteExists(vid, IDs) Then
                            If IDs <> "" Then
                                ' Example: IDs "12,7,40" and vid 7 give "12,,40", the doubled
                                ' comma is collapsed to "12,40", and any leading or trailing comma
                                ' is trimmed.
                                IDs = Replace(IDs, CStr(vid), "", 1, -1, CompareMethod.Text)
                                IDs = Replace(IDs, ",,", ",")
                                If IDs <> "" Then
                                    IDs = IDs.Trim(","c)
                                End If

                                SetFavoritesIDs(IDs)
                            End If
                        End If
                    End If
                End If
            Catch
                ' Error is unimportant.
            End Try
        ElseIf sender.Key.StartsWith("MainTab_") Then
            Dim newExplorerViewFilterID As Long = 0L
            ' Keys have the form "MainTab_<pageID>" as built in UpdateExplorerViewFilter; a suffix
            ' that is not a number is ignored.
            If Long.TryParse(sender.Key.Substring("MainTab_".Length), newExplorerViewFilterID) Then
                ' The old page's selection is saved before the filter changes, TGViews is
                ' activated, and the new page is persisted last.
                BeforeLeavePage()
                SetExplorerViewFilter(newExplorerViewFilterID)
                Dim tgViews As TreeGrid = CType(Me.Host.Control("TGViews"), TreeGrid)
                If Not tgViews.Active Then
                    tgViews.Active = True
                End If
                AfterEnterPage()
            End If
        End If

    End Sub

    Protected Overrides Sub OnLayout()
        ' The saved page is restored before the base layout runs, so m_ExplorerViewFilterID is
        ' already set while the base class lays out.
        m_ExplorerViewFilterID = Me.UserSettings.GetLong("MainPage")
        MyBase.OnLayout()
        If Not Me.Application.Interactive Then Return
        Dim newHeight As Integer = 25
        newHeight = Me.Host.Skin.ControlSkin.GetExplorerHeight
        ' The vertical splitter is placed at the skin's explorer height and the user cannot drag
        ' it.
        Me.Host.SplitterPosVertical = newHeight
        Me.Host.AllowedSplitterFeature(OblaTec.BW2Browser.Skin.SplitterDirection.Vertical) = OblaTec.BW2Browser.Skin.SplitterFeature.None
        UpdateExplorerViewFilter()
    End Sub

    Protected Overrides Sub OnLayoutComplete()
        MyBase.OnLayoutComplete()

        ' Without a stored control name the main grid becomes the active one.
        Dim activeControlName As String = Me.UserSettings.GetString("LastSelectionControlName")
        If activeControlName.IsEmpty Then
            activeControlName = "TGViews"
        End If

        ' A startup setting overrides the stored control: it switches to the stored page and seeds
        ' that page's LastSelectionID. Example "3;17" sets page 3 and "LastSelectionID:3" = 17,
        ' which TGViews selects on its next refresh.
        Dim startUpViewSettings As String() = Me.UserSettings.GetString(UserSettingsForStartupViewItem)?.Split(";"c)
        If Not startUpViewSettings.IsEmpty Then
            activeControlName = "TGViews"
            SetExplorerViewFilter(CLng(startUpViewSettings(0)))
            Me.UserSettings.SetValue("LastSelectionID:" & startUpViewSettings(0), CLng(startUpViewSettings(1)))
        End If

        ' The control is looked up by the chosen name, its name is stored back, and it is
        ' activated if it is not already.
        Dim activeControl As Forms.Control = Me.Host.Control(activeControlName)
        If Not activeControl Is Nothing Then
            Me.UserSettings.SetValue("LastSelectionControlName", activeControl.Name)
            If Not activeControl.Active Then
                activeControl.Active = True
            End If
        End If


        ' Only when the start item has a host: the current user's active email accounts with
        ' auto-reply on are queried and, if the user answers Yes, auto-reply is cleared on each
        ' one.
        If Not Me.Portal.Application.StartItem.Host Is Nothing Then
            Dim sqlQuery As String = "SELECT EmailAccount_ID FROM terpEmailAccounts "
            sqlQuery &= " WHERE EmailAccount_BOID = " & Portal.GetItemIDbyGUID("63a64d54-52a0-4ef5-b103-4f155d84e205")
            sqlQuery &= " AND EmailAccount_Active = 1 AND EmailAccount_AutoReply = 1 AND EmailAccount_Item_ID = " & Portal.User.ID
            Dim accountTable As Table = Portal.GetTableNoCacheUpdate(sqlQuery)
            If accountTable.RowCount > 0 AndAlso Portal.Application.StartItem.MsgBox("QuestionDisableEmailAutoReply", "EmailAutoReply", MessageBoxStyle.Question, MessageBoxButtonStyle.YesNo, Nothing, "") = MessageBoxButton.Yes Then
                For n As Integer = 0 To accountTable.RowCount - 1
                    Dim emailAccountId As Long = accountTable.GetValue(n, "EmailAccount_ID")
                    Dim emailAccount As BusinessItem = Nothing
                    ' Finally closes each account that was opened and not yet closed, even when
                    ' setting the property or saving throws.
                    Try
                        emailAccount = Portal.OpenItem(emailAccountId, BusinessItem.OpenStyle.Normal, Nothing)
                        If emailAccount IsNot Nothing Then
                            emailAccount.Properties("EmailAccount_AutoReply").Value = 0
                            emailAccount.Save()
                        End If
                    Finally
                        If emailAccount IsNot Nothing AndAlso Not emailAccount.IsClosed Then
                            emailAccount.Close()
                            emailAccount = Nothing
                        End If

                    End Try
                Next
            End If
        End If


    End Sub
    ''' <summary>
    ''' Unhooks the container Resize handler added by ConfigureFavoritesLayout; any error, including
    ''' a favorites grid that was never created, is swallowed.
    ''' </summary>
    Protected Overrides Sub OnHide()
        MyBase.OnHide()
        Try
            RemoveHandler CType(Me.m_FavoritesTG, Forms.Control).Container.Resize, AddressOf Container_Resize
        Catch
        End Try
    End Sub
#End Region

#Region "Other functions and procedures"

    ''' <summary>
    ''' Returns Nothing when no favorites selection is stored, so the grid keeps its own selection.
    ''' </summary>
    Private Function GetUserSettingsFavoritesSelectedIDs() As Long()

        Dim lastSelectionId As Long = Me.UserSettings.GetLong("LastSelectionID")
        If lastSelectionId <> 0 Then
            Return New Long() {lastSelectionId}
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads "LastSelectionID:&lt;pageID&gt;" first, then falls back to
    ''' "TGView_&lt;pageID&gt;_SelectionID", which is removed after one read. Example: page 3 with
    ''' no first key and 17 in the second returns {17} and deletes the second key.
    ''' </summary>
    Private Function GetUserSettingsSelectedIDs(pageID As Long) As Long()
        Dim ReadSelectionID As Long = Me.UserSettings.GetLong("LastSelectionID:" & pageID)
        If ReadSelectionID = 0 Then
            ReadSelectionID = Me.UserSettings.GetLong("TGView_" & pageID & "_SelectionID")
            Me.UserSettings.RemoveValue("TGView_" & pageID & "_SelectionID")
        End If
        If ReadSelectionID <> 0 Then
            Return New Long() {ReadSelectionID}
        Else
            Return Nothing
        End If

    End Function

    Private Sub AfterEnterPage()
        ' Writing the settings at once makes the page available to OnLayout at the next start.
        Me.UserSettings.SetValue("MainPage", m_ExplorerViewFilterID)
        Me.UserSettings.Write()


    End Sub

    Private Sub BeforeLeavePage()

        ' The focused control decides which grid's selection is saved: the favorites grid's under
        ' the shared key, otherwise TGViews' under the page-specific key.
        If Not FormHost.FocusControl Is Nothing Then
            If FormHost.FocusControl.Name = "TGViewsFavorites" Then
                Me.UserSettings.SetValue("LastSelectionID", FormHost.FocusControl.SelectedItemID)
                Me.UserSettings.SetValue("LastSelectionControlName", "TGViewsFavorites")
            Else

                Dim tgViews As Forms.Control = Me.Host.Control("TGViews")
                Me.UserSettings.SetValue("LastSelectionID:" & m_ExplorerViewFilterID, tgViews.SelectedItemID)
                Me.UserSettings.SetValue("LastSelectionControlName", tgViews.Name)
            End If

        End If

    End Sub


    ''' <summary>
    ''' Works on a clone of the explorer data: keeps top-level rows flagged as main pages,
    ''' translates them, filters again after UpdateTranslation, and sorts by View_Order then
    ''' View_Caption. It builds the "MainTabs" menu once, marks the current tab, and with no current
    ''' page clicks the first tab. Finally it sets up the favorites grid.
    ''' </summary>
    Private Sub UpdateExplorerViewFilter()
        Dim view As Table = CloneExplorerData()
        ' The caption and picture columns are added when missing so the translation, sorting and
        ' menu building below can always read them.
        If Not view.Columns.Exists("View_Caption") Then
            view.Columns.Add("View_Caption", DataTypeEnum.tString)
        End If
        If Not view.Columns.Exists("View_Picturename") Then
            view.Columns.Add("View_Picturename", DataTypeEnum.tString)
        End If

        view.Filters.Clear()
        view.Filters.Add(view.Columns.Column("View_Parent_View_ID").Index, FilterOperator.Equal, 0, False, False)
        view.Filters.Add(view.Columns.Column("View_MainExplorerPage").Index, FilterOperator.Equal, True, False, False)
        view.Filters.Filter()
        UpdateTranslation(view)

        view.Filters.Clear()
        view.Filters.Add(view.Columns.Column("View_Parent_View_ID").Index, FilterOperator.Equal, 0, False, False)
        view.Filters.Add(view.Columns.Column("View_MainExplorerPage").Index, FilterOperator.Equal, True, False, False)
        view.Filters.Filter()

        view.SortIndexes.Clear()
        view.SortIndexes.Add("View_Order", False, SortAsDataTypes.asNormal)
        view.SortIndexes.Add("View_Caption", False, SortAsDataTypes.asNormal)
        view.SortIndexes.Sort()

        ' The tab menu is built only once per explorer; later calls only update which tab is
        ' enabled.
        If Not Menus.KeyExists("MainTabs") Then
            Dim mainTabs As Tools.MenuItem = Menus.Add("MainTabs", "MainTabs", Nothing, "")

            For t As Integer = 0 To view.RowCount - 1
                Dim pageID As Long = view.GetValue(t, "View_ID")

                Dim pageIconName As String = view.GetValue(t, "View_PictureName")
                Dim pageCaption As String = CStr(view.GetValue(t, "View_Caption"))
                mainTabs.Add("MainTab_" & pageID.ToString, pageCaption, pageIconName, "")

            Next
        End If

        ' Set Checked status of the menu item.
        If m_ExplorerViewFilterID <> 0 Then

            For Each subMenuItem As Tools.MenuItem In Menus("MainTabs").GetChildren
                ' The current page's tab is disabled to mark it as checked, and all other tabs are
                ' enabled again.
                If String.Compare(subMenuItem.Key, "MainTab_" & m_ExplorerViewFilterID) = 0 Then
                    subMenuItem.Enabled = False
                Else
                    If Not subMenuItem.Enabled Then
                        subMenuItem.Enabled = True
                    End If
                End If
            Next
        Else
            ' Clicking the first tab runs the "MainTab_" branch of OnMenuItemClickInternal, which
            ' sets and saves that page; this needs at least one main page row.
            Menus("MainTabs").Item("MainTab_" & CLng(view.GetValue(0, "View_ID"))).Click()
        End If

        ConfigureFavoritesLayout()
    End Sub

#End Region

#Region "Favorites"

#Region "Member variables Favorites"
    ''' <summary>
    ''' Default property, so Me("name") returns the named resource as a Bitmap;
    ''' ResourceManager.GetObject gives Nothing for an unknown name, and DirectCast throws if the
    ''' resource is not a Bitmap.
    ''' </summary>
    Default Friend ReadOnly Property GetImage(ByVal n As String) As Bitmap
        Get
            Dim rs As System.Resources.ResourceManager = My.Resources.ResourceManager
            Dim f As Object = rs.GetObject(n, My.Resources.Culture)
            Return DirectCast(f, Bitmap)
        End Get
    End Property
    ''' <summary>
    ''' Set by ConfigureFavoritesLayout and used by the remove-favorite menu, ResizeFavorites and
    ''' OnHide.
    ''' </summary>
    Private WithEvents m_FavoritesTG As TreeGrid = Nothing
    ''' <summary>
    ''' Set while ResizeFavorites moves the grids, so Container_Resize ignores resize events those
    ''' moves cause.
    ''' </summary>
    Private m_IgnoreResizing As Boolean = False

    ' LinkIndexes that should be loaded
    Private m_favIDs As String = ""
    ' Favoreites as text GUID ( with link to resource )
    Private m_favGUIDs As String = ""

    ''' <summary>
    ''' The today GUID is put in front of the registry GUIDs when favorites are resolved, and its ID
    ''' is pinned first and cannot be removed.
    ''' </summary>
    Private m_favTodayGUID As String = ""
    Private m_favTodayID As Long = 0
    ''' <summary>
    ''' Table handed to the favorites grid on RefreshingData; stays Nothing until
    ''' RefreshFavoritesGrid first runs.
    ''' </summary>
    Private m_favTable As Table = Nothing
#End Region

    Private Function FavoritesEnabled() As Boolean
        ' Favorites features, including the grid and its menu entries, are switched by this
        ' registry boolean.
        Return Me.Portal.RegistryEntryBoolean("08a6277b-f183-4d6c-9a25-904e6afc4aea")
    End Function

    ''' <summary>
    ''' Creates the favorites grid once in the same container as TGViews, copying TGViews'
    ''' configuration. With both grids' anchors cleared, their placement comes only from
    ''' ResizeFavorites. Any exception is only traced.
    ''' </summary>
    Private Sub ConfigureFavoritesLayout()
        Try
            If Not FavoritesEnabled() Then
                Return
            End If
            If Me.Host Is Nothing Then
                Return
            End If

            Dim baseTreeGrid As TreeGrid = CType(Me.Host.Control("TGViews"), TreeGrid)
            Dim favTreeGrid As TreeGrid = GetFavoritesGrid()
            If favTreeGrid Is Nothing Then
                Dim c As ControlContainer = baseTreeGrid.Container
                If c Is Nothing Then
                    Return
                End If
                baseTreeGrid.Anchor = New Forms.Anchor(False, False, False, False)
                favTreeGrid = c.App.Controls.CreateInstance("TreeGrid", c)
                favTreeGrid.Name = "TGViewsFavorites"
                baseTreeGrid.CopyConfiguration(favTreeGrid)
                favTreeGrid.Anchor = New Forms.Anchor(False, False, False, False)
                favTreeGrid.LayoutHint = "L;X2;R"

                c.Add(favTreeGrid)
            End If
            ' The grid is kept in the WithEvents field whether it was just created or already
            ' existed.
            m_FavoritesTG = favTreeGrid
            AddHandler CType(Me.m_FavoritesTG, Forms.Control).Container.Resize, AddressOf Container_Resize

        Catch ex As Exception
            Portal.Trace.Log(ex, Me)
        End Try
    End Sub


    ''' <summary>
    ''' Rebuilds the favorites table from a clone of the explorer data and hands it over through
    ''' InvalidateData. It does nothing while the favorites grid does not exist.
    ''' </summary>
    Private Sub RefreshFavoritesGrid()
        Dim g As TreeGrid = GetFavoritesGrid()
        If Not g Is Nothing Then
            Dim favIDs As String = GetFavoritesIDs()
            ' Read base table. Remove all rows that are not in the favIDs list.
            Dim t As Table = CloneExplorerData()
            ' IsFavoriteViewID checks against m_favIDs, which GetFavoritesIDs just refreshed.
            For r As Integer = t.RowCount - 1 To 0 Step -1
                If Not IsFavoriteViewID(CLng(t.GetValue(r, "View_ID"))) Then
                    t.DeleteRow(r)
                End If
            Next
            ViewCountWatchSet("TGFavorites", t)

            ' add favorites root:
            t.Rows.Add(1)
            ' The root's ID is the row count after adding it; with 3 favorites the table has 4
            ' rows and the root gets ID 4.
            Dim rootFavID As Long = t.RowCount
            t.SetValue(t.RowCount - 1, "View_ID", rootFavID)
            t.SetValue(t.RowCount - 1, "View_BOID", Nortavex.Business.Constants.Common.Objects.View.Id)
            t.SetValue(t.RowCount - 1, "View_Active", True)
            t.SetValue(t.RowCount - 1, "View_Picturename", "favorites")
            t.SetValue(t.RowCount - 1, "View_Caption", GetCaptionByKey("favorites"))
            Dim firstRowRequiresUpdate As Boolean = False
            ' Every row except the root is parented to the root, and the today favorite gets
            ' View_Order -1 so the sort below puts it first.
            For r As Integer = 0 To t.RowCount - 1
                ' for all other, the parental id:
                Dim vid As Long = t.GetValue(r, "View_ID")
                If vid <> rootFavID Then

                    t.SetValue(r, "View_Parent_View_ID", rootFavID)
                    If firstRowRequiresUpdate = False AndAlso vid = m_favTodayID Then
                        firstRowRequiresUpdate = True
                        t.SetValue(r, "View_Order", -1)
                    End If

                End If
            Next
            t.SortIndexes.Clear()
            t.SortIndexes.Add("View_Order", False, SortAsDataTypes.asNormal)
            t.SortIndexes.Add("View_Caption", False, SortAsDataTypes.asNormal)
            t.SortIndexes.Sort()



            ' The table is not set on the grid directly: InvalidateData makes the grid raise
            ' RefreshingData, where OnControlEvent supplies m_favTable.
            m_favTable = t
            g.InvalidateData()

        End If

    End Sub
    ''' <summary>
    ''' Checks against the comma-separated ID cache filled by GetFavoritesIDs and SetFavoritesIDs.
    ''' </summary>
    Public Function IsFavoriteViewID(ByVal vid As Long) As Boolean
        Return m_favIDs.IndexOf(CStr(vid)) >= 0
    End Function


    ''' <summary>
    ''' Returns Nothing when there is no host or the favorites grid has not been created yet.
    ''' </summary>
    Private Function GetFavoritesGrid() As TreeGrid
        If Not Me.Host Is Nothing Then
            Dim c As Forms.Control = Me.Host.Control("TGViewsFavorites")
            If Not c Is Nothing Then
                Return CType(c, TreeGrid)
            End If
        End If
    End Function

    ''' <summary>
    ''' The favorites height is its calculated height but at least 50, and the main grid shrinks to
    ''' leave that plus a 5 pixel gap. Example: container height 600, main grid at Y 40 and
    ''' calculated height 30 give main height 505 and favorites at Y 550 with height 50.
    ''' </summary>
    Private Sub ResizeFavorites(ByVal BaseTG As TreeGrid, ByVal FavoritesTG As TreeGrid)
        Try
            m_IgnoreResizing = True
            Dim favRowCount As Integer = 0
            If Not m_FavoritesTG Is Nothing AndAlso Not m_FavoritesTG.InnerTable Is Nothing Then
                favRowCount = m_FavoritesTG.InnerTable.RowCount
            End If

            Dim nHeight As Integer = Math.Max(FavoritesTG.GetCalculatedHeight, 50)
            BaseTG.Size = New System.Drawing.Size(BaseTG.Size.Width, BaseTG.Container.Height - BaseTG.Position.Y - nHeight - 5)

            'Favoriten im Knowledgedesktop Drag and Drop auch unter den Eintraegen
            ' Dragging any explorer item on the favorites grid should be allowed althought the favorites grid can hold no child elements.
            ' SubGridPos is not longer valid in a dragdrop operation
            ' Unclear what it does (can be ignored)

            If nHeight > FavoritesTG.Size.Height Then
                FavoritesTG.Position = New System.Drawing.Point(BaseTG.Position.X, BaseTG.Position.Y + BaseTG.Size.Height + 5)
                FavoritesTG.Size = New System.Drawing.Size(BaseTG.Size.Width, nHeight)
            Else
                FavoritesTG.Size = New System.Drawing.Size(BaseTG.Size.Width, nHeight)

                FavoritesTG.Position = New System.Drawing.Point(BaseTG.Position.X, BaseTG.Position.Y + BaseTG.Size.Height + 5)

            End If
        Finally
            m_IgnoreResizing = False
        End Try
    End Sub

    ''' <summary>
    ''' Handles container resizes not caused by ResizeFavorites itself, re-laying out both grids.
    ''' </summary>
    Private Sub Container_Resize()
        If Not m_IgnoreResizing AndAlso Not Me.Host Is Nothing Then
            Dim baseTreeGrid As TreeGrid = CType(Me.Host.Control("TGViews"), TreeGrid)
            Dim favoritesTreeGrid As TreeGrid = GetFavoritesGrid()
            If Not favoritesTreeGrid Is Nothing Then
                ResizeFavorites(baseTreeGrid, favoritesTreeGrid)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Joins the today GUID and the registry GUIDs with ";" and, when that differs from m_favGUIDs,
    ''' resolves each GUID to an item ID. GUIDs that resolve to 0 are skipped, and the rest are
    ''' joined with ",". Example: two GUIDs resolving to 12 and 0 give "12". With no GUIDs at all
    ''' the function returns Nothing.
    ''' </summary>
    Friend Function GetFavoritesIDs() As String


        Dim p As Portal = Portal.CurrentInstance
        Dim favTodayGUID As String = m_favTodayGUID
        Dim RegFavGUIDs As String = p.RegistryEntry("c0c7a57f-6504-4874-9478-f86beb047437")
        If RegFavGUIDs <> "" Then
            If favTodayGUID <> "" Then
                favTodayGUID &= ";"
            End If
            favTodayGUID &= RegFavGUIDs
        End If
        If favTodayGUID <> "" Then
            If m_favGUIDs <> favTodayGUID Then
                Dim aGUIDs() As String = Split(favTodayGUID, ";")
                Dim sb As New System.Text.StringBuilder
                For i As Integer = 0 To aGUIDs.Length - 1
                    Dim sGUID As String = aGUIDs(i)
                    If sGUID <> "" Then
                        Dim nId As Long = p.GetItemIDbyGUID(sGUID)
                        If nId <> 0 Then
                            If sb.Length > 0 Then
                                sb.Append(",")
                            End If
                            sb.Append(nId)
                        End If
                    End If
                Next
                m_favIDs = sb.ToString
            End If
            Return m_favIDs
        End If
    End Function

    ''' <summary>
    ''' Converts each ID to its GUID, dropping unresolved ones and the today GUID, and writes them
    ''' to the registry joined by ";". The GUID and ID caches are then updated so GetFavoritesIDs
    ''' can reuse them, and the grid is rebuilt. Example: IDs "12,7" are saved as their two GUIDs
    ''' separated by ";".
    ''' </summary>
    Friend Sub SetFavoritesIDs(ByVal FavoritesIDs As String)
        Dim p As Portal = Portal.CurrentInstance
        Dim a() As String = Split(FavoritesIDs, ",")
        Dim sb As New System.Text.StringBuilder

        Dim s As String
        For i As Integer = 0 To a.Length - 1
            s = a(i)
            If s <> "" Then
                Dim nGUID As String = p.GetItemGUIDbyID(s)
                If nGUID <> "" AndAlso nGUID <> m_favTodayGUID Then  ' dont save favorite today
                    If sb.Length > 0 Then sb.Append(";")
                    sb.Append(nGUID)
                End If
            End If
        Next i

        Dim guids As String = sb.ToString

        p.RegistryEntry("c0c7a57f-6504-4874-9478-f86beb047437") = guids

        Dim ft As String = m_favTodayGUID
        If guids <> "" Then
            If ft <> "" Then
                ft &= ";"
            End If
            ft &= guids
        End If

        m_favGUIDs = ft
        m_favIDs = FavoritesIDs

        RefreshFavoritesGrid()

    End Sub
    ''' <summary>
    ''' Returns 0 when TGViews has no View_ID column or any error occurs, since the function value
    ''' is then never assigned.
    ''' </summary>
    Private Function GetCurrentViewID() As Long
        Try
            Dim tgViews As TreeGrid = CType(Me.Host.Control("TGViews"), TreeGrid)
            If tgViews.InnerTable.Columns.Exists("View_ID") Then
                GetCurrentViewID = tgViews.InnerTable.GetValue("View_ID")
            End If
        Catch
            ' Error is not important
        End Try
    End Function

    ''' <summary>
    ''' IDs receives the current favorites list through ByRef so callers can append to it or remove
    ''' from it; the result is False for a zero ID or on any error.
    ''' </summary>
    Private Function FavoriteExists(ByVal ViewID As Long, ByRef IDs As String) As Boolean
        ' Returns false when it's not
        Try
            If ViewID <> 0 Then
                IDs = GetFavoritesIDs()
                If InStr(IDs, CStr(ViewID), CompareMethod.Text) > 0 Then
                    FavoriteExists = True
                End If
            End If
        Catch
            ' Error is not important
        End Try
    End Function
#End Region

#Region "Plus only"
    <BusinessObjects.CallableAction(BusinessObjects.CallableActionMode.None)>
    Public Sub OpenHelp()
        ' Only values starting with "http" are opened with Process.Start; anything else, including
        ' an empty entry, is written to the trace.
        Dim helpUri As String = Portal.RegistryEntry("278aba95-32ac-4fda-ad1d-800f9491e63f")
        If Not String.IsNullOrEmpty(helpUri) AndAlso helpUri.StartsWith("http") Then
            Process.Start(helpUri)
        Else
            Portal.Trace.Log($"Portal online help url is invalid: [{helpUri}]", Me)
        End If
    End Sub

    ''' <summary>
    ''' Leases are first kept only for objects with visible windows, then modules are released with
    ''' both flags set; a failure is traced and shown in a critical message box.
    ''' </summary>
    <BusinessObjects.CallableAction(BusinessObjects.CallableActionMode.None)>
    Public Sub ReleaseLicenseModules()
        ' Lets try to free unused modules first
        TryReleaseUnusedLicenseModules()

        Try
            ClientLicenseChecker.Instance.ReleaseModules(True, True)
        Catch ex As Exception
            Portal.Trace.Log(ex, "Failed to force releasing license modules", Me)
            MsgBox(ex.Message, "Prime", MessageBoxStyle.Critical, MessageBoxButtonStyle.OKOnly, Nothing, "")
        End Try
    End Sub

    <BusinessObjects.CallableAction(BusinessObjects.CallableActionMode.None)>
    Public Sub NortavexImportBaublatt()
        ' The item is created from a registry GUID and shown modally.
        Dim nortavexImportBaublattBinder As BusinessItem = Me.Portal.CreateItem("e6e6fc1f-e5ec-474d-a7ae-ffbf2eeb125e", False)
        nortavexImportBaublattBinder.ShowDialog()
    End Sub

    ''' <summary>
    ''' Collects the business object IDs of visible windowed items and passes them to
    ''' KeepLeasesForObjects; any error is only traced, so the forced release in
    ''' ReleaseLicenseModules still runs.
    ''' </summary>
    Private Sub TryReleaseUnusedLicenseModules()
        Try
            ' Create a list of business Objects that are opened and are visible.
            Dim openBusinessItems = Me.Application.BusinessItems.GetWindowedItems()
            Dim visibleItemIds As New List(Of Long)
            For i As Integer = 0 To openBusinessItems.GetUpperBound(0)
                If openBusinessItems(i) IsNot Nothing AndAlso openBusinessItems(i).Visible AndAlso openBusinessItems(i).BusinessObject IsNot Nothing Then
                    visibleItemIds.Add(openBusinessItems(i).BusinessObject.ID)
                End If
            Next

            ClientLicenseChecker.Instance.KeepLeasesForObjects(visibleItemIds)
        Catch ex As Exception
            Portal.Trace.Log(ex, "Failed to cleanup leased modules by visible business items")
        End Try


    End Sub
#End Region
End Class
End Namespace
