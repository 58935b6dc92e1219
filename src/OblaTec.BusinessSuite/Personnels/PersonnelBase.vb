' Holds the behaviour of a personnel record that is also a user account. It sets who may edit it,
' keeps its default email account and role assignments consistent, and guards rows in its child
' tree grids. Opening it is a three-step chain. OnOpenItemInternal queues a count query under the
' key ItemID_CheckIsSoleAdmin, OnAfterOpen turns the result into m_IsSoleAdmin, and OnLayout uses
' that flag to enable the admin checkbox. The application and portal event sources are attached in
' OnLayout and released in OnClose, so their handlers only fire while the form is open. The shared
' actions batch their writes or job requests into one transactional DBScript per call.
Option Explicit On
Option Strict On
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser

Namespace Personnels
    ''' <summary>
    ''' Extends AccountRelatedBase with the user, team, email and license behaviour. Several members
    ''' reuse the hard-coded role GUID that OnLayout reads as isAdmin and OnSaveInternal ties to
    ''' User_LicenseIsAdmin.
    ''' </summary>
    Public Class PersonnelBase
        Inherits AccountRelatedBase

        ''' <summary>
        ''' Assigned in OnLayout and set to Nothing in OnClose, so m_app_ItemDelete and
        ''' m_app_ItemSave only react while the form is laid out.
        ''' </summary>
        Private WithEvents m_app As BW2Browser.Application
        ''' <summary>
        ''' Assigned and released together with m_app, which scopes m_portal_SecurityChanged to the
        ''' open form.
        ''' </summary>
        Private WithEvents m_portal As BW2Browser.Portal
        ''' <summary>
        ''' True when no other active user with User_LicenseIsAdmin set exists besides the currently
        ''' signed-in portal user. OnAfterOpen sets it and OnLayout reads it.
        ''' </summary>
        Private m_IsSoleAdmin As Boolean = False

        ''' <summary>
        ''' The TeamIDs property must be added before FillTeamIDs writes it. The menu registered
        ''' here is later fetched by key from OnControlEvent when the email grid's context menu
        ''' opens.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            Properties.Add("TeamIDs", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString)
            FillTeamIDs()
            Me.Menus.Add("SetDefaultEmailAccount", "SetDefaultEmailAccount",
                         "email", "")

            ' A saved record that belongs to another user becomes read-only unless the signed-in
            ' user holds one of two hard-coded roles. New records (ID 0) and the user's own record
            ' keep their current state, and an already read-only record is left unchanged.
            If Not [ReadOnly] AndAlso ID <> 0 AndAlso ID <> Portal.User.ID AndAlso
                Not Portal.User.IsInRole("819a0c28-d301-4ba4-a4cd-eb82ff23618a") AndAlso
                Not Portal.User.IsInRole("f4ed5b0b-9388-4e7d-afbd-2b31d69b500e") Then
                [ReadOnly] = True
            End If
        End Sub

        ''' <summary>
        ''' Runs before the item is opened and adds a count query to the shared open script. The
        ''' result key is built from ItemID, so item 42 uses "42_CheckIsSoleAdmin", the same key
        ''' OnAfterOpen builds from ID. The query excludes the current portal user, not the record
        ''' being opened.
        ''' </summary>
        Public Shared Sub OnOpenItemInternal(ItemID As Long, boi As BW2Browser.Infos.BusinessObjectInfo, dbs As Database.DBScript)
            Try
                dbs.AddSelect(ItemID & "_CheckIsSoleAdmin", "SELECT COUNT(*) FROM tbw2Users WHERE " &
                              "User_Active<>0 AND " &
                              "User_LicenseIsAdmin<>0 AND User_ID <>" & OblaTec.BW2Browser.Portal.CurrentInstance.User.ID & " AND " &
                              "User_BOID IN (SELECT Item_ID FROM tbw2Items WHERE Item_GUID IN ('704b5049-e657-4d8e-8328-d6d6e0141384'))")
            Catch ex As Exception
                ' A failure to queue the query is only logged. In that case OnAfterOpen finds no
                ' value for its key.
                boi.Portal.Trace.Log(ex, boi.Portal.Application.StartItem)
            End Try
            ' Sits outside the Try, so it runs whether or not adding the query threw.
            BW2Browser.Tools.ReflectionInfo.InvokeBaseClass()
        End Sub
        Protected Overrides Sub OnAfterOpen(ByVal rs As ResultSet)
            MyBase.OnAfterOpen(rs)
            ' Converts the queued count into the flag. A count of 0 makes m_IsSoleAdmin True, and
            ' a count of 2 makes it False.
            m_IsSoleAdmin = CInt(rs.GetValue(ID & "_CheckIsSoleAdmin")) < 1
        End Sub
        ''' <summary>
        ''' Builds TeamIDs as a comma-separated list of the record's team IDs. Rows 5 and 9 give
        ''' "5,9". An unsaved record, an empty result or any query error gives "0", so the value is
        ''' never an empty string.
        ''' </summary>
        Private Sub FillTeamIDs()
            If ID <> 0 Then
                Try
                    Dim t As Table = GetTable("SELECT TeamMember_Team_ID FROM terpTeamsMembers WHERE TeamMember_Personnel_ID=" & ID)
                    Dim c As String = ""
                    If t.RowCount = 0 Then
                        c = "0"
                    End If
                    ' The separator is added before every value except the first, so the list has
                    ' no leading or trailing comma.
                    For i As Integer = 0 To t.RowCount - 1
                        If i > 0 Then
                            c &= ","
                        End If
                        c &= CStr(t.GetValue(i, 0))
                    Next
                    OverrideReadOnlyProperty("TeamIDs", c)
                Catch
                    OverrideReadOnlyProperty("TeamIDs", "0")
                End Try
            Else
                OverrideReadOnlyProperty("TeamIDs", "0")
            End If

        End Sub

        ''' <summary>
        ''' Base layout runs first so the host controls exist before they are looked up by name.
        ''' </summary>
        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()
            ' Assigning the WithEvents fields here attaches the application and portal event
            ' handlers of this class.
            m_app = Application
            m_portal = Portal

            Try
                ' Gives the email grid an empty context menu object. OnControlEvent clears and
                ' refills it each time the menu is shown. A missing control is ignored.
                Dim tgea As TreeGrid = DirectCast(Host.Control("TGEmailAccounts"), TreeGrid)
                tgea.RowContextMenu = New MenuBar
            Catch
            End Try

            ' All three license controls share one Try. If an earlier property or control is
            ' missing, the later ones are silently left as they were.
            Try
                Dim isAdmin As Boolean = Portal.User.IsInRole("819a0c28-d301-4ba4-a4cd-eb82ff23618a")

                Dim c As Forms.Control = Properties("User_LicenseIsAdmin").FindControl
                c.Visible = isAdmin
                ' The admin checkbox is disabled only on the signed-in user's own record when no
                ' other admin exists. For example, editing yourself with m_IsSoleAdmin True gives
                ' False OrElse False, so the box is disabled; editing anyone else keeps it
                ' enabled.
                c.Enabled = ID <> Portal.User.ID OrElse Not m_IsSoleAdmin

                Dim developerControl As Forms.Control = Properties("User_LicenseIsDeveloper").FindControl()
                developerControl.Visible = isAdmin
                ' Visibility follows the admin role, but the developer box can only be edited when
                ' the client license allows development.
                developerControl.Enabled = ClientLicenseChecker.Instance.LicenseInfo.DevelopmentAllowed

                Properties("Personnel_LicenseIsBaseData").FindControl().Visible = Portal.User.IsPortalSaaSAdministrator

            Catch
            End Try

        End Sub

        ''' <summary>
        ''' When the record stays editable after the base rules, attendance service can only be
        ''' changed by portal administrators, API users or holders of the human-resources role.
        ''' </summary>
        Protected Overrides Sub SetReadOnly()
            MyBase.SetReadOnly()
            If Not [ReadOnly] Then
                Properties("Personnel_AttendanceServiceEnabled").ReadOnly =
                    Not Portal.User.IsPortalAdministrator AndAlso Not Portal.User.IsAPIUser AndAlso
                    Not Portal.User.IsInRole(Nortavex.Business.Constants.Organization.Roles.HumanResources.Guid)
            End If
        End Sub

        ''' <summary>
        ''' Makes the selected row of the email grid this person's default account. The pointer
        ''' update and both IsDefault updates commit together in one transaction.
        ''' </summary>
        Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As MouseButtons)
            If Key = "SetDefaultEmailAccount" Then
                Dim tg As TreeGrid = DirectCast(Host.Control("TGEmailAccounts"), TreeGrid)

                Using dbs As DBScript = Portal.CreateDBScript
                dbs.AddBeginTransaction()
                dbs.AddCommitAllTransactionsOnExecute()
                dbs.AddSQL("UPDATE terpPersonnels SET Personnel_Default_EmailAccount_ID = " & tg.SelectedItemID & " WHERE Personnel_ID=" & ID)
                ' Clearing IsDefault on all of this person's accounts must come before the next
                ' statement sets it on the chosen account. In the reverse order the chosen account
                ' would be reset to 0 as well.
                dbs.AddSQL("UPDATE terpEmailAccounts SET EmailAccount_IsDefault=0 WHERE EmailAccount_Item_ID=" & ID)
                dbs.AddSQL("UPDATE terpEmailAccounts SET EmailAccount_IsDefault=1 WHERE EmailAccount_Item_BOID=" & BusinessObject.ID & " AND EmailAccount_ID=" & tg.SelectedItemID)
                dbs.Execute()
                End Using

                ' Mirrors the new default into the in-memory property so the form agrees with the
                ' database without reloading. The grid is then refreshed to show the new flags.
                Properties("Personnel_Default_EmailAccount_ID").ManagedValue = tg.SelectedItemID
                tg.RefreshData()

            End If

            ' The base handler runs for every key, including SetDefaultEmailAccount after it has
            ' been processed here.
            MyBase.OnMenuItemClick(Key, button)
        End Sub

        ''' <summary>
        ''' Dispatches grid events by control name. Each branch either marks the event handled or
        ''' answers a QueryMenuItemEnabled request for the DeleteItem, OpenItem or NewItem entries.
        ''' </summary>
        Protected Overrides Sub OnControlEvent(ByVal sender As Forms.Control, ByVal e As Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)
            If sender.Name = "TGEmailAccounts" Then
                If TypeOf e Is TreeGrid.OnShowContextMenu Then
                    Dim tg As TreeGrid = DirectCast(sender, TreeGrid)
                    ' The context menu is rebuilt on every show. The set-default entry is offered
                    ' only for a single selected row with a nonzero item ID.
                    tg.RowContextMenu.Clear()

                    If Not tg.AreMultipleRowsSelected AndAlso tg.SelectedItemID <> 0 Then
                        tg.RowContextMenu.Add(Menus("SetDefaultEmailAccount"))
                    End If
                ElseIf e.Name = "MenuItem.DeleteItem" OrElse
                    e.Name = "MenuItem.OpenItem" Then

                    Dim tg As TreeGrid = DirectCast(sender, TreeGrid)
                    ' The email grid can list accounts whose EmailAccount_Item_BOID is not this
                    ' business object's ID. For the current row of such an account, the delete and
                    ' open menu events are marked handled here.
                    If tg.InnerTable.CurrentRowIndex >= 0 AndAlso CLng(tg.InnerTable.GetValue(tg.InnerTable.CurrentRowIndex, "EmailAccount_Item_BOID")) <> BusinessObject.ID Then
                        e.Handled = True
                    End If
                ElseIf e.Name = "QueryMenuItemEnabled" Then
                    Dim tg As TreeGrid = DirectCast(sender, TreeGrid)
                    If DirectCast(e, TreeGrid.QueryMenuItemEnabled).Key = "DeleteItem" OrElse
                    DirectCast(e, TreeGrid.QueryMenuItemEnabled).Key = "OpenItem" Then

                        ' Answers False for delete and open on those same rows, so the entries are
                        ' reported as disabled, matching the handling above.
                        If tg.InnerTable.CurrentRowIndex >= 0 AndAlso CLng(tg.InnerTable.GetValue(tg.InnerTable.CurrentRowIndex, "EmailAccount_Item_BOID")) <> BusinessObject.ID Then
                            DirectCast(e, TreeGrid.QueryMenuItemEnabled).Return = False
                            e.Handled = True
                        End If
                    End If

                End If
            ElseIf sender.Name = "TGSecurity" Then

                ' Deletes only selected security rows whose RoleGroupRole_Type is 0; any other
                ' type is skipped without notice. The prompt key switches to the plural text when
                ' more than one row is selected.
                If e.Name = "MenuItem.DeleteItem" Then
                    Dim tg As TreeGrid = DirectCast(sender, TreeGrid)
                    Dim itemIds() As Long = tg.GetSelectedIDs
                    Dim key As String = "BW2ItemDeletePrompt"
                    If itemIds.Length > 1 Then key = "BW2ItemsDeletePrompt"

                    If MsgBox(key, "BW2ItemDeleteTitle", MessageBoxStyle.Question, MessageBoxButtonStyle.YesNoCancel) = MessageBoxButton.Yes Then
                        Dim dbs As DBScript = Portal.CreateDBScript
                        dbs.AddBeginTransaction()
                        dbs.AddCommitAllTransactionsOnExecute()
                        For Each ItemID As Long In itemIds
                            Dim rowIndex As Integer = tg.GetRowIndex(ItemID)
                            If CInt(tg.InnerTable.GetValue(rowIndex, "RoleGroupRole_Type")) = 0 Then
                                dbs.AddDeleteItemUnchecked(ItemID, CLng(tg.InnerTable.GetValue(rowIndex, tg.BOIDColumn)))
                            End If
                        Next
                        ' Deletions for all qualifying rows are committed together in one
                        ' transaction.
                        dbs.Execute()
                    End If
                    ' The event is marked handled whatever the user answered, so this branch
                    ' decides the delete outcome alone.
                    e.Handled = True
                ElseIf e.Name = "QueryMenuItemEnabled" Then
                    Dim tg As TreeGrid = DirectCast(sender, TreeGrid)
                    Dim qmie As TreeGrid.QueryMenuItemEnabled = DirectCast(e, TreeGrid.QueryMenuItemEnabled)
                    If qmie.Key = "DeleteItem" OrElse
                        qmie.Key = "OpenItem" Then

                        ' A single selected row with a nonzero RoleGroupRole_Type is enough to
                        ' report delete and open as unavailable. The loop stops at the first such
                        ' row.
                        Dim selids() As Long = tg.GetSelectedIDs
                        For Each ItemID As Long In selids
                            If CInt(tg.InnerTable.GetValue(tg.GetRowIndex(ItemID), "RoleGroupRole_Type")) <> 0 Then
                                qmie.Return = False
                                e.Handled = True
                                Exit For
                            End If
                        Next
                    ElseIf qmie.Key = "NewItem" Then
                        ' New is offered only when the grid is editable, the user may create items
                        ' in the grid's security group, and the protection level is ReadWrite.
                        ' All three must hold.
                        qmie.Return = Not tg.ReadOnly AndAlso
                            Portal.User.HasPermissionStatic(Portal.ConfigurationInfo.BusinessObjectInfos(tg.BusinessObjectGUID).SecurityGroupGUID, Nortavex.ObjectModel.ItemPermission.Create, Nothing, 0, Nothing) AndAlso
                            tg.Protection = RoleProtector.ProtectionLevel.ReadWrite
                        e.Handled = True
                    End If
                End If
            ElseIf sender.Name = "TGProducts" Then
                ' If any selected product row is virtual, the delete event is marked handled. When
                ' every row has PersonnelProduct_IsVirtual 0, the event passes through unhandled.
                If e.Name = "MenuItem.DeleteItem" Then
                    Dim tg As TreeGrid = DirectCast(sender, TreeGrid)
                    Dim selids() As Long = tg.GetSelectedIDs
                    For Each pid As Long In selids
                        Dim rowindex As Integer = tg.GetRowIndex(pid)
                        Dim isvirtual As Integer = CInt(tg.InnerTable.GetValue(rowindex, "PersonnelProduct_IsVirtual"))
                        If isvirtual <> 0 Then
                            e.Handled = True
                            Exit For
                        End If
                    Next

                ElseIf e.Name = "QueryMenuItemEnabled" Then
                    Dim tg As TreeGrid = CType(sender, TreeGrid)

                    If CType(e, TreeGrid.QueryMenuItemEnabled).Key = "DeleteItem" OrElse
                       CType(e, TreeGrid.QueryMenuItemEnabled).Key = "OpenItem" Then

                        ' Uses the same virtual-row test as the delete branch: one virtual row
                        ' disables delete and open for the whole selection.
                        Dim selids() As Long = tg.GetSelectedIDs
                        For Each pid As Long In selids
                            Dim rowindex As Integer = tg.GetRowIndex(pid)
                            Dim isvirtual As Integer = CInt(tg.InnerTable.GetValue(rowindex, "PersonnelProduct_IsVirtual"))
                            If isvirtual <> 0 Then
                                CType(e, TreeGrid.QueryMenuItemEnabled).Return = False
                                e.Handled = True
                                Exit For
                            End If
                        Next
                    End If
                End If

            ElseIf sender.Name = "TGTeams" Then
                ' Mirrors the product branch, testing TeamMember_IsVirtual on the team grid.
                If e.Name = "MenuItem.DeleteItem" Then

                    Dim tg As TreeGrid = DirectCast(sender, TreeGrid)
                    Dim selids() As Long = tg.GetSelectedIDs
                    For Each pid As Long In selids
                        Dim rowindex As Integer = tg.GetRowIndex(pid)
                        Dim isvirtual As Integer = CInt(tg.InnerTable.GetValue(rowindex, "TeamMember_IsVirtual"))
                        If isvirtual <> 0 Then
                            e.Handled = True
                            Exit For
                        End If
                    Next

                ElseIf e.Name = "QueryMenuItemEnabled" Then
                    Dim tg As TreeGrid = CType(sender, TreeGrid)

                    If CType(e, TreeGrid.QueryMenuItemEnabled).Key = "DeleteItem" OrElse
                       CType(e, TreeGrid.QueryMenuItemEnabled).Key = "OpenItem" Then

                        ' One virtual team membership in the selection disables delete and open.
                        Dim selids() As Long = tg.GetSelectedIDs
                        For Each pid As Long In selids
                            Dim rowindex As Integer = tg.GetRowIndex(pid)
                            Dim isvirtual As Integer = CInt(tg.InnerTable.GetValue(rowindex, "TeamMember_IsVirtual"))
                            If isvirtual <> 0 Then
                                CType(e, TreeGrid.QueryMenuItemEnabled).Return = False
                                e.Handled = True
                                Exit For
                            End If
                        Next
                    End If
                End If
            ElseIf sender.Name = "TGMobileDeviceApplications" Then
                If e.Name = "QueryMenuItemEnabled" AndAlso
                DirectCast(e, TreeGrid.QueryMenuItemEnabled).Key = "DeleteItem" Then
                    ' Mobile device applications can be deleted only while viewing one's own
                    ' record, where Me.ID equals the signed-in user's ID.
                    DirectCast(e, TreeGrid.QueryMenuItemEnabled).Return = (Me.ID = Portal.User.ID)
                    e.Handled = True
                End If
            End If

        End Sub

        ''' <summary>
        ''' Releasing both WithEvents fields before the base close stops the application and portal
        ''' handlers from reaching a closed form.
        ''' </summary>
        Protected Overrides Sub OnClose(ByRef cancel As Boolean)
            m_app = Nothing
            m_portal = Nothing
            MyBase.OnClose(cancel)
        End Sub

        Private Sub m_app_ItemDelete(ByVal ItemID As Long, boi As Infos.BusinessObjectInfo) Handles m_app.ItemDelete
            ' When the item deleted anywhere in the application is this person's default email
            ' account, the default pointer is cleared in memory.
            If CLng(Properties("Personnel_Default_EmailAccount_ID").Value) = ItemID Then
                Properties("Personnel_Default_EmailAccount_ID").ManagedValue = Nothing
            End If
        End Sub

        ''' <summary>
        ''' When an email account item of the hard-coded business object is saved for this saved
        ''' person while no default is set, that account becomes the default. Only the first such
        ''' save while the pointer is 0 triggers this. Any error is swallowed.
        ''' </summary>
        Private Sub m_app_ItemSave(ByVal Item As BusinessItem) Handles m_app.ItemSave
            Try
                If ID <> 0 AndAlso Item.BusinessObject.GUID = "63a64d54-52a0-4ef5-b103-4f155d84e205" AndAlso CLng(Item.Properties("EmailAccount_Item_ID").Value) = ID AndAlso CLng(Properties("Personnel_Default_EmailAccount_ID").Value) = 0 Then
                    Dim dbs As DBScript = Portal.CreateDBScript
                    dbs.AddBeginTransaction()
                    dbs.AddCommitAllTransactionsOnExecute()
                    dbs.AddSQL("UPDATE terpPersonnels SET Personnel_Default_EmailAccount_ID = " & Item.ID & " WHERE Personnel_ID=" & ID)
                    dbs.AddSQL("UPDATE terpEmailAccounts SET EmailAccount_IsDefault=1 WHERE EmailAccount_Item_BOID=" & BusinessObject.ID & " AND EmailAccount_ID=" & Item.ID)
                    dbs.Execute()

                    Properties("Personnel_Default_EmailAccount_ID").ManagedValue = Item.ID
                    ' The in-memory property and the grid are refreshed after Execute, so the form
                    ' reflects the committed state.
                    CType(Host.Control("TGEmailAccounts"), TreeGrid).RefreshData()
                End If
            Catch

            End Try
        End Sub

        ''' <summary>
        ''' Returns the addresses of active, send-capable accounts owned by this person or by any
        ''' team the person belongs to. Each address is paired with "Personnel_ID" or "Team_ID" to
        ''' say which kind of owner it has.
        ''' </summary>
        Public Overrides Function QueryEmailAddresses() As List(Of KeyValuePair(Of String, String))
            Dim result As New List(Of KeyValuePair(Of String, String))
            ' The left join attaches this person's row to every account so Pref can compare each
            ' account with the stored default. The ordering puts the default first, then personal
            ' accounts, then the rest by address. A personal default, another personal account and
            ' a team account come back in that order.
            Dim tb As Table = Portal.GetTable("SELECT EmailAccount_Email, " &
                                                "Pers = CASE WHEN EmailAccount_Item_ID=" & ID & " THEN 1 ELSE 0 END," &
                                                "Pref = CASE WHEN EmailAccount_ID = Personnel_Default_EmailAccount_ID THEN 1 ELSE 0 END " &
                                              "FROM terpEmailAccounts LEFT OUTER JOIN terpPersonnels ON Personnel_ID=" & ID & " " &
                                              "WHERE EmailAccount_Active = 1 AND EmailAccount_ReceiveOnly=0 AND " &
                                              "(EmailAccount_Item_ID=" & ID & " OR " &
                                              "EmailAccount_Item_ID IN (SELECT TeamMember_Team_ID FROM terpTeamsMembers WHERE TeamMember_Personnel_ID = " & ID & ")) " &
                                              "ORDER BY Pref DESC, Pers DESC, EmailAccount_Email ASC")
            For i As Integer = 0 To tb.RowCount - 1
                Dim adr As String = CStr(tb.GetValue(i, 0))
                ' Pers is 1 only when the account's owner ID equals this record's ID. That value
                ' alone decides between the two labels.
                Dim isPers As Boolean = CBool(tb.GetValue(i, 1))
                result.Add(New KeyValuePair(Of String, String)(adr, If(isPers, "Personnel_ID", "Team_ID")))
            Next
            Return result
        End Function

        Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)
            Select Case sender.Name
                ' Deactivating the personnel record also deactivates the linked user, when that
                ' property exists. Reactivating does not switch the user back on.
                Case "Personnel_Active"
                    If Properties.Exists("User_Active") AndAlso Not CBool(sender.Value) Then
                        Properties("User_Active").ManagedValue = False
                    End If
            End Select
        End Sub

        Protected Overrides Sub OnPropertyValidate(ByVal sender As BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
            Select Case sender.Name
                Case "User_Code"
                    ' The cleaned code replaces the typed value through the ByRef parameter, so
                    ' the uniqueness check and the stored value both use the cleaned form.
                    NewValue = Common.StringFunctions.CleanFilename(CStr(NewValue))
                    ' Any existing user with the same code cancels the change and shows a balloon
                    ' on the bound control. A failure to show the balloon is ignored.
                    If CInt(GetSQLValue("SELECT COUNT(*) FROM tbw2Users WHERE User_Code=" & BW2Global.CDBStr(NewValue))) > 0 Then
                        cancel = True
                        Try
                            sender.FindControl.BalloonBox(GetCaptionByKey("ValidationRule_User_Code"), , "msgbox2")
                        Catch
                        End Try
                    End If
            End Select
            ' The base validation runs after this check and receives the possibly changed value
            ' and cancel flag.
            MyBase.OnPropertyValidate(sender, NewValue, cancel)
        End Sub

        Protected Overrides Function OnGetObject(ByVal key As String) As Object
            ' Answers True for the InheritReadOnlyState key and leaves every other key to the base
            ' class.
            If key = "InheritReadOnlyState" Then Return True
            Return MyBase.OnGetObject(key)
        End Function

        ''' <summary>
        ''' Adds bulk property-change entries to the shared actions menu, but only when a
        ''' "propertychange" submenu already exists. A separator is appended after them.
        ''' </summary>
        Public Shared Sub OnAddActionsMenu(ByVal sharedactions As SharedActions, ByVal ItemID As Long, boi As Infos.BusinessObjectInfo)
            If sharedactions.MenuItem.KeyExists("propertychange") Then
                Dim propertyChangeMenu As Tools.MenuItem = sharedactions.MenuItem.Item("propertychange")
                Dim propertyChangeActions() As PropertyChangeActionInfo =
                {
                    New PropertyChangeActionInfo,
                    New PropertyChangeActionInfo("Personnel_Language_Dimension_ID", PropertyChangeActionInfo.ExpansionMode.LoadFromCache, False),
                    New PropertyChangeActionInfo,
                    New PropertyChangeActionInfo("Personnel_Company_ID", PropertyChangeActionInfo.ExpansionMode.LoadFromCache, False),
                    New PropertyChangeActionInfo("Personnel_CompanySite_ID", PropertyChangeActionInfo.ExpansionMode.LoadFromCache, False),
                    New PropertyChangeActionInfo("Personnel_BusinessUnit_Dimension_ID", PropertyChangeActionInfo.ExpansionMode.LoadFromCache, False),
                    New PropertyChangeActionInfo("Personnel_CostUnit_ID", PropertyChangeActionInfo.ExpansionMode.LoadFromCache, False),
                    New PropertyChangeActionInfo,
                    New PropertyChangeActionInfo("Personnel_Manager_Personnel_ID", PropertyChangeActionInfo.ExpansionMode.LoadFromCache, False),
                    New PropertyChangeActionInfo("Personnel_Assistant_Personnel_ID", PropertyChangeActionInfo.ExpansionMode.LoadFromCache, False),
                    New PropertyChangeActionInfo,
                    New PropertyChangeActionInfo("Personnel_Priority_Dimension_ID", PropertyChangeActionInfo.ExpansionMode.LoadFromCache, False),
                    New PropertyChangeActionInfo("Personnel_Flag_Dimension_ID", PropertyChangeActionInfo.ExpansionMode.LoadFromCache, False)
                }
                ' The array order is the order passed to AddPropertyChangeActions, with the
                ' parameterless entries placed between groups of related properties.
                sharedactions.AddPropertyChangeActions(propertyChangeMenu, ItemID, boi, propertyChangeActions)
                sharedactions.AddSeparatorToMenu(propertyChangeMenu)
            End If
        End Sub

        ''' <summary>
        ''' Stores this user's language as the GUID of the cached translation item whose
        ''' Translation_Code matches the number. The optional script lets the write join a caller's
        ''' transaction.
        ''' </summary>
        Public Sub SetLanguage(ByVal LanguageNumber As String, Optional ByVal dbs As DBScript = Nothing)
            ' Only the text before the first semicolon is used, so "1036;x" becomes "1036". CInt
            ' then needs that part to be numeric.
            LanguageNumber = Split(LanguageNumber, ";")(0)
            Dim guid As String = ""
            Dim itemsIDs() As Long = Portal.Cache.GetCachedIDs(Portal.GetItemIDbyGUID("c52769b9-9271-41ca-b004-91271dd505c3"))
            ' Every cached item is checked and the last match wins. With no match, the empty guid
            ' is stored.
            For i As Integer = 0 To itemsIDs.GetUpperBound(0)
                If CInt(Portal.Cache.GetItemTextFormatted(itemsIDs(i), "[{Translation_Code}]")) = CInt(LanguageNumber) Then
                    guid = Portal.Cache.GetItemGuid(itemsIDs(i))
                End If
            Next

            Portal.SetUserRegistryEntryValue("8282724a-202c-46f2-a004-e62514a93dee", ID, guid, dbs)
        End Sub

        <BusinessObjects.CallableAction(CallableActionMode.None)>
        Public Sub ChangePasswordDialog()
            Portal.User.ChangePasswordDialog(ID)
        End Sub

        ''' <summary>
        ''' Moves relations using the same business object GUID that CopyRoleGroupAssignments
        ''' browses with a Personnel_ID filter.
        ''' </summary>
        Public Overrides Sub MoveRelationsTo()
            MoveRelationsTo("bf18e7d7-ffc0-4899-bb91-76b7411fdb6e", 0, "", "")
        End Sub

        ''' <summary>
        ''' Copies one chosen person's role-group and role assignments, plus the admin, developer
        ''' and base-data license flags, onto every selected target person.
        ''' </summary>
        <CallableAction(CallableActionMode.SharedAction)>
        Public Shared Sub CopyRoleGroupAssignments(aci As ActionCallerInfo)
            If aci.RelatedItemIDRange.Length > 0 Then
                Dim bi As BusinessItem = aci.GetCallingBusinessItem(True)
                ' An unsaved calling record is saved first so it has a real ID. A 0 in the first
                ' target slot is then replaced with that ID. If required data is missing, the
                ' error is shown and the action stops.
                If TypeOf bi Is PersonnelBase AndAlso bi.ID = 0 Then

                    Try
                        bi.Save()
                        If aci.RelatedItemIDRange(0) = 0 Then
                            aci.RelatedItemIDRange(0) = bi.ID
                        End If
                    Catch ex As BW2DataMissingException
                        CType(bi, PersonnelBase).OnDataException(ex, False)
                        Return
                    End Try
                End If

                Dim browseResult As MessageBoxButton
                ' The browse filter keeps the targets out of the choices, so the source can never
                ' also be a target. Cancel or a zero selection ends the action.
                Dim originalPersonnelId As Long = bi.Browse("bf18e7d7-ffc0-4899-bb91-76b7411fdb6e",
                                                            0, "Personnel_ID NOT IN (" & TextConverter.Join(aci.RelatedItemIDRange, ",") & ")", "", browseResult)
                If browseResult <> MessageBoxButton.Cancel AndAlso originalPersonnelId <> 0 Then
                    Dim rolegroupOriginAssociationid As Long = bi.Portal.GetItemIDbyGUID("0e5507ca-4a0f-4baf-8cbb-21a02ac95b4f")
                    Dim roleOriginAssocationId As Long = bi.Portal.GetItemIDbyGUID("a70bf5a4-710c-4016-9b09-f196892dbc53")

                    ' The placeholders take a column list ({0}) and a user ID ({1}). The same
                    ' templates read the source's assignments and build the subqueries that delete
                    ' the targets' existing ones. For source 17, queries(0) selects the distinct
                    ' role group IDs where RoleGroupUser_User_ID = 17.
                    Dim rolegroupQueryString As String = "SELECT {0} FROM tbw2RoleGroupsUsers JOIN tbw2RoleGroups ON RoleGroup_ID = RoleGroupUser_RoleGroup_ID WHERE RoleGroupUser_User_ID = {1} AND RoleGroupUser_BOID = " & rolegroupOriginAssociationid
                    Dim roleQueryString As String = "SELECT {0} FROM tbw2RolesUsers WHERE RoleUser_User_ID = {1} AND RoleUser_BOID = " & roleOriginAssocationId
                    Dim queries(1) As String
                    queries(0) = String.Format(rolegroupQueryString, "DISTINCT RoleGroupUser_RoleGroup_ID", originalPersonnelId)
                    queries(1) = String.Format(roleQueryString, "DISTINCT RoleUser_Role_ID", originalPersonnelId)
                    ' The source assignments are read once, before the loop, and reused for every
                    ' target.
                    Dim tables As Table() = bi.Portal.GetTablesNoCacheUpdate(queries)
                    Dim rgqt As Table = tables(0)
                    Dim rqt As Table = tables(1)

                    Using dbs As DBScript = bi.Portal.CreateDBScript
                        dbs.AddBeginTransaction()
                        dbs.AddCommitAllTransactionsOnExecute()

                        ' For each target, existing assignments of both association types are
                        ' deleted and then recreated from the source rows. The result is a
                        ' replacement, not a merge.
                        For Each targetPersonnelId As Long In aci.RelatedItemIDRange
                            ' The easiest way to remove all affectations for now is to flag them all as deleted
                            dbs.AddDeleteItemsUnchecked(String.Format(rolegroupQueryString, "RoleGroupUser_ID", targetPersonnelId), rolegroupOriginAssociationid)
                            For rgi As Integer = 0 To rgqt.RowCount - 1
                                Dim RoleGroupId As Long = CLng(rgqt.GetValue(rgi, 0))
                                Dim RoleGroupUser As BusinessItem = bi.Portal.CreateItem("0e5507ca-4a0f-4baf-8cbb-21a02ac95b4f", False)
                                RoleGroupUser.Properties("RoleGroupUser_User_ID").Value = targetPersonnelId
                                RoleGroupUser.Properties("RoleGroupUser_RoleGroup_ID").Value = RoleGroupId
                                RoleGroupUser.SaveAndCloseToDBScript(dbs)
                            Next

                            dbs.AddDeleteItemsUnchecked(String.Format(roleQueryString, "RoleUser_ID", targetPersonnelId), roleOriginAssocationId)
                            For i As Integer = 0 To rqt.RowCount - 1
                                Dim RoleID As Long = CLng(rqt.GetValue(i, 0))
                                Dim RoleUser As BusinessItem = bi.Portal.CreateItem("a70bf5a4-710c-4016-9b09-f196892dbc53", False)
                                RoleUser.Properties("RoleUser_User_ID").Value = targetPersonnelId
                                RoleUser.Properties("RoleUser_Role_ID").Value = RoleID
                                RoleUser.SaveAndCloseToDBScript(dbs)
                            Next
                            ' The join pairs the target row with the source row, so only the
                            ' target's columns change.
                            dbs.AddSQL("UPDATE tTarget SET tTarget.Personnel_LicenseIsBaseData = tSource.Personnel_LicenseIsBaseData " &
                                       "FROM terpPersonnels tTarget JOIN terpPersonnels tSource " &
                                       "ON tSource.Personnel_ID = " & originalPersonnelId & " AND tTarget.Personnel_ID = " & targetPersonnelId)
                            dbs.AddSQL("UPDATE tTarget SET tTarget.User_LicenseIsAdmin = tSource.User_LicenseIsAdmin, " &
                                       "tTarget.User_LicenseIsDeveloper = tSource.User_LicenseIsDeveloper " &
                                       "FROM tbw2Users tTarget JOIN tbw2Users tSource " &
                                       "ON tSource.User_ID = " & originalPersonnelId & " AND tTarget.User_ID = " & targetPersonnelId)

                            Dim bid As Long = bi.Portal.GetItemBOID(targetPersonnelId)
                            ' Each target gets an update server event and a write mutation in the
                            ' same script. All targets commit in one transaction by the single
                            ' Execute.
                            bi.Portal.PostServerEvent(dbs, BW2Global.ServerEventEnum.UpdateEvent, targetPersonnelId, bid)
                            dbs.AddWriteMutation(targetPersonnelId.ToString, bid)
                        Next
                        dbs.Execute()
                    End Using

                End If
            End If

        End Sub

        ''' <summary>
        ''' Each grid is refreshed in its own Try, so a missing or failing grid does not stop the
        ''' other refreshes.
        ''' </summary>
        Private Sub m_portal_SecurityChanged() Handles m_portal.SecurityChanged
            Try
                Dim tgsec As TreeGrid = DirectCast(Host.Control("TGSecurity"), TreeGrid)
                If tgsec IsNot Nothing Then tgsec.RefreshData()
            Catch
            End Try
            Try
                Dim tgTeams As TreeGrid = DirectCast(Host.Control("TGTeams"), TreeGrid)
                If tgTeams IsNot Nothing Then tgTeams.RefreshData()
            Catch
            End Try
            Try
                Dim tgprods As TreeGrid = DirectCast(Host.Control("TGProducts"), TreeGrid)
                If tgprods IsNot Nothing Then tgprods.RefreshData()
            Catch
            End Try
        End Sub


        Protected Overrides Sub OnSaveInternal(ByVal dbs As DBScript, ByVal propertyResolver As System.Collections.Hashtable)
            MyBase.OnSaveInternal(dbs, propertyResolver)

            ' A new record also gets a default work calendar assignment. ResolveID(UniqueId)
            ' stands in for this record's ID, which is not known until the script runs.
            If ID = 0 Then
                '---On cree le calendrier de travail par defaut
                Dim icbi As BusinessItem = Portal.CreateItem("69931c87-e844-49ef-818f-a4f04ef2be0e", True)
                icbi.Properties("ItemWorkCalendar_Item_ID").Value = New ResolveID(UniqueId)
                icbi.Properties("ItemWorkCalendar_CostPrize").Value = 0
                icbi.Properties("ItemWorkCalendar_WorkCalendar_ID").Value = Portal.GetItemIDbyGUID("c65b654e-0a1a-4003-be69-a313c9fcf2ac")
                Dim startDate As Date = CDate(Properties("Personnel_EntryDate").Value)
                ' Without an entry date, the calendar starts on the first day of the current
                ' month. Day 17 gives AddDays(-16), which lands on day 1.
                If startDate = Nothing Then
                    startDate = Date.Today
                    startDate = startDate.AddDays(-(startDate.Day - 1))
                End If
                icbi.Properties("ItemWorkCalendar_DateStart").Value = startDate
                icbi.SaveAndCloseToDBScript(dbs)

            End If

            ' Each license flag is synchronised with its role only when the flag changed in this
            ' edit. A set flag adds the role and a cleared flag removes it.
            If Properties("User_LicenseIsAdmin").HasChanged Then
                AddRoleRelation(dbs, CBool(Properties("User_LicenseIsAdmin").Value), Portal.GetItemIDbyGUID("819a0c28-d301-4ba4-a4cd-eb82ff23618a"))
            End If

            If Properties("User_LicenseIsDeveloper").HasChanged Then
                AddRoleRelation(dbs, CBool(Properties("User_LicenseIsDeveloper").Value), Portal.GetItemIDbyGUID("e9454279-6ebb-4c73-86db-0e23515a124c"))
            End If

            If Properties("Personnel_LicenseIsBaseData").HasChanged Then
                AddRoleRelation(dbs, CBool(Properties("Personnel_LicenseIsBaseData").Value), Portal.GetItemIDbyGUID("00427188-f400-48b1-8671-ff6e22b4a870"))
            End If

        End Sub

        <CallableAction(CallableActionMode.None)>
        Public Sub ExportAllEmails()
            ' Queues a single export job carrying this user's code. The confirmation appears only
            ' after Execute has written the job request.
            Dim dbs As DBScript = Portal.CreateDBScript
            dbs.AddBeginTransaction()
            dbs.AddCommitAllTransactionsOnExecute()
            Dim ParametersFields As New Specialized.NameValueCollection
            ParametersFields.Item("User_Code") = CStr(Properties("User_Code").Value)
            OblaTec.BW2Browser.JobEngine.JobEngine.AddJobToDBScript(dbs, "ExportAllEmails", System.Guid.NewGuid.ToString, ParametersFields)
            dbs.Execute()

            MsgBox("Export has been scheduled.", "Prime")
        End Sub

        <BusinessObjects.CallableAction(CallableActionMode.SharedAction)>
        Public Shared Sub ArchiveEmails(aci As BusinessObjects.ActionCallerInfo)
            Dim days As String = OblaTec.BW2Browser.Portal.CurrentInstance.Application.StartItem.InputBox("DaysCountNotEdited", "ArchiveEmailsAction",
                                                                        "msgbox2")
            ' An empty answer ends silently. A non-numeric one shows an error. Jobs are queued
            ' only after the backup warning is answered Yes.
            If Not String.IsNullOrEmpty(days) Then
                If Not IsNumeric(days) Then
                    OblaTec.BW2Browser.Portal.CurrentInstance.Application.StartItem.MsgBox("ErrorNotIntegerInput", "ErrorFormat")
                Else
                    If OblaTec.BW2Browser.Portal.CurrentInstance.Application.StartItem.MsgBox("ArchiveDirectoryBackupWarning",
                                                              "ArchiveDirectoryBackupWarningTitle",
                                                              MessageBoxStyle.Information,
                                                              MessageBoxButtonStyle.YesNoCancel) = MessageBoxButton.Yes Then
                        Using dbs As DBScript = OblaTec.BW2Browser.Portal.CurrentInstance.CreateDBScript
                            dbs.AddBeginTransaction()
                            dbs.AddCommitAllTransactionsOnExecute()
                            For Each PersonnelID As Long In aci.RelatedItemIDRange
                                Dim fields As New Specialized.NameValueCollection
                                fields.Item("ItemID") = PersonnelID.ToString
                                fields.Item("Days") = days
                                fields.Item("UserID") = OblaTec.BW2Browser.Portal.CurrentInstance.User.ID.ToString
                                fields.Item("Action") = "archive"
                                OblaTec.BW2Browser.JobEngine.JobEngine.AddJobToDBScript(dbs, "ArchiveEmails", System.Guid.NewGuid.ToString, fields)
                            Next
                            dbs.Execute()
                        End Using
                    End If
                End If
            End If
        End Sub

        <BusinessObjects.CallableAction(CallableActionMode.SharedAction)>
        Public Shared Sub ArchiveDocuments(aci As BusinessObjects.ActionCallerInfo)
            Dim rule As BusinessItem = OblaTec.BW2Browser.Portal.CurrentInstance.CreateItem("482b2293-4ef4-4d7e-b08a-5d12301f1233", False)
            rule.ShowDialog()
            If rule.DialogResult <> BusinessItem.BW2DialogResult.None Then
                Using dbs As DBScript = OblaTec.BW2Browser.Portal.CurrentInstance.CreateDBScript
                    dbs.AddBeginTransaction()
                    dbs.AddCommitAllTransactionsOnExecute()
                    For Each PersonnelID As Long In aci.RelatedItemIDRange
                        Dim fields As New Specialized.NameValueCollection
                        fields.Item("PersonnelID") = PersonnelID.ToString
                        fields.Item("DocumentTypes") = CStr(rule.Properties("Runtime_Extensions").Value).ToString
                        fields.Item("DocumentMinimumSize") = CStr(rule.Properties("Runtime_MinimumSize").Value).ToString
                        Dim identifier As Long = CLng(rule.Properties("Runtime_Identifier_ID").Value)
                        fields.Item("DocumentIdentifier") = identifier.ToString
                        fields.Item("UserID") = OblaTec.BW2Browser.Portal.CurrentInstance.User.ID.ToString
                        fields.Item("Action") = "archive"
                        OblaTec.BW2Browser.JobEngine.JobEngine.AddJobToDBScript(dbs, "ArchiveDocuments", System.Guid.NewGuid.ToString, fields)
                    Next
                    dbs.Execute()
                End Using
            End If
        End Sub

        <CallableAction(CallableActionMode.SharedAction)>
        Public Shared Sub ResetUserSettings(aci As ActionCallerInfo)
            If aci.RelatedItemIDRange.Length = 0 Then
                Return
            End If

            Dim item = aci.GetCallingBusinessItem(False)
            If item Is Nothing Then
                Return
            End If

            Dim unprocessedUsers = New List(Of Long)()
            Dim processedUsers = New List(Of Long)()

            Using dbs = item.Portal.CreateDBScript()
                dbs.AddBeginTransaction()
                dbs.AddCommitAllTransactionsOnExecute()

                For i = 0 To aci.RelatedItemIDRange.Length - 1
                    Dim currentUserId = aci.RelatedItemIDRange(i)

                    ' For each processed user, the settings rows are deleted and an update server
                    ' event carrying the ResetUserSettings key is posted in the same script.
                    If UserStoresSettingsInDatabase(aci.GetCallingBusinessItem(False).Portal, currentUserId) Then
                        processedUsers.Add(currentUserId)
                        Dim currentUserBoid = aci.RelatedItemBOIDRange(i)

                        dbs.AddSQL("DELETE FROM [dbo].[tbw2UserSettings] WHERE [UserSetting_User_ID] = " & currentUserId)
                        Dim serverEvent = New ServerEventInfo(BW2Global.ServerEventEnum.UpdateEvent, currentUserId, currentUserBoid, aci.GetCallingBusinessItem(False).Portal.User.ID, Long.MaxValue, String.Empty, String.Empty)
                        serverEvent.DataDictionary.Add("ResetUserSettings", currentUserId.ToString())
                        aci.GetCallingBusinessItem(False).Portal.PostServerEvent(dbs, serverEvent, ServerEventContext.TargetType.All)
                    Else
                        unprocessedUsers.Add(currentUserId)
                    End If
                Next

                ' Execute runs only when at least one user was processed. Otherwise the queued
                ' transaction is never executed.
                If processedUsers.Any() Then
                    dbs.Execute()
                End If
            End Using
            ' Both messages can appear in one call: first the users skipped for local storage,
            ' then the users reset, each listed by cached display text.
            If unprocessedUsers.Any() Then
                Dim lm = New Nortavex.LocalizableMessage("LocalSettingsResetImpossible", "Impossible to reset settings for users using local storage. Affected user(s): [{users}]")
                lm.SetString("users", String.Join(", ", unprocessedUsers.Select(Function(x) aci.GetCallingBusinessItem(False).Portal.Cache.GetItemTextMedium(x))))
                aci.GetCallingBusinessItem(False).ShowInformation(Of IInteractive)(LocalizableMessageTranslator.Translate(lm), "Prime", False)
            End If
            If processedUsers.Any() Then
                Dim lm = New Nortavex.LocalizableMessage("LocalSettingsReset", "User settings was successfully reset. Processed user(s): [{users}]")
                lm.SetString("users", String.Join(", ", processedUsers.Select(Function(x) aci.GetCallingBusinessItem(False).Portal.Cache.GetItemTextMedium(x))))
                aci.GetCallingBusinessItem(False).ShowInformation(Of IInteractive)(LocalizableMessageTranslator.Translate(lm), "Prime", False)
            End If
        End Sub

        ''' <summary>
        ''' A missing or empty registry value means False. Any other value goes through
        ''' TextConverter.ToBoolean with False as its fallback.
        ''' </summary>
        Private Shared Function UserStoresSettingsInDatabase(portal As Portal, userId As Long) As Boolean
            Dim userStoresInDatabase = portal.GetUserRegistryEntryValue(Nortavex.Business.Constants.Common.Registry.UserSettingsStoredInDatabase.Guid, userId)
            If String.IsNullOrEmpty(userStoresInDatabase) Then
                Return False
            End If

            Return TextConverter.ToBoolean(userStoresInDatabase, False)
        End Function

        ''' <summary>
        ''' Adds or removes this user's link to RoleID without duplicates. Adding an existing link
        ''' or removing an absent one does nothing.
        ''' </summary>
        Private Sub AddRoleRelation(ByVal dbs As DBScript, ByVal ToAdd As Boolean, ByVal RoleID As Long)
            Dim roleRelationID As Long = 0
            ' A new record cannot have a link yet, so roleRelationID stays 0 and only the add path
            ' can act.
            If ID <> 0 Then
                roleRelationID = CLng(GetSQLValue("SELECT RoleUser_ID FROM tbw2RolesUsers" &
                                                  " WHERE RoleUser_User_ID=" & ID & " AND RoleUser_Role_ID=" & RoleID))
            End If

            If ToAdd Then
                If roleRelationID = 0 Then
                    Dim roleUser As BusinessItem = Portal.CreateItem("a70bf5a4-710c-4016-9b09-f196892dbc53", False)
                    roleUser.Properties("RoleUser_Role_ID").Value = RoleID
                    If ID = 0 Then
                        ' For an unsaved user, the link points at ResolveID(UniqueId), like the
                        ' work calendar in OnSaveInternal.
                        roleUser.Properties("RoleUser_User_ID").Value = New ResolveID(UniqueId)
                    Else
                        roleUser.Properties("RoleUser_User_ID").Value = ID
                    End If
                    roleUser.SaveAndCloseToDBScript(dbs)
                End If
            Else
                If roleRelationID <> 0 Then
                    dbs.AddDeleteItemUnchecked(roleRelationID, Portal.GetItemIDbyGUID("a70bf5a4-710c-4016-9b09-f196892dbc53"))
                End If
            End If
        End Sub

    End Class

End Namespace
