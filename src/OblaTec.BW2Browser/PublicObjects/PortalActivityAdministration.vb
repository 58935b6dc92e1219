' Manages a portal's item locks and refreshes its session list. The "Unlock" entry of a custom
' right-click menu and the lock grid's own delete command both lead to UnlockItems. UnlockItems
' puts one unlock per selected lock row into a single transactional script and runs it only if the
' user confirms. Login and logout server events, and the application's lock and unlock events,
' only set refresh flags, and only while the matching grid is on screen. The grids reload when the
' portal raises ServerEventUpdateComplete, so a burst of events causes at most one reload per
' grid.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Global

Namespace PublicObjects
Public Class PortalActivityAdministration
    Inherits BusinessItem


    ''' <summary>
    ''' Set in OnLayout, and stays Nothing when the layout has no TGLocks grid.
    ''' </summary>
    Dim locksTG As TreeGrid
    Private WithEvents m_Port As Portal
    Private WithEvents m_App As Application
    Dim m_MenuLocksGridRightClick As MenuItem
    Dim m_TBCell As Integer
    ''' <summary>
    ''' Set by the event handlers below and cleared in m_Port_ServerEventUpdateComplete after the
    ''' reload.
    ''' </summary>
    Dim m_TGLocksRefreshNeeded As Boolean = False
    Dim m_TGSessionsRefreshNeeded As Boolean = False

    ''' <summary>
    ''' Holds Portal and Application in WithEvents fields so the handlers below start receiving
    ''' events. It also builds the context menu whose "Unlock" key OnMenuItemClickInternal matches.
    ''' </summary>
    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()

        m_Port = Portal
        m_App = Application

        m_MenuLocksGridRightClick = Menus.Add("GridMenuLocks", "", "", "")
        Dim l_Bar As New MenuBar
        l_Bar.Add(m_MenuLocksGridRightClick.Add("Unlock", "Unlock", "delete", "TTTUnlockItem"))
        m_MenuLocksGridRightClick.AssignedBar = l_Bar

    End Sub


    Protected Overrides Sub OnDispose()
        MyBase.OnDispose()
        ' Clearing the WithEvents fields detaches every Handles routine, so no event reaches this
        ' object after disposal.
        m_Port = Nothing
        m_App = Nothing
    End Sub
    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()

        Try
            ' Renames the grid's built-in DeleteItem entry to Unlock. Any exception here is
            ' ignored, so layout goes on without the relabel.
            For Each control As String In {"TGLocks"}
                Dim l_Ctrl As Forms.Control = Host(control)
                If l_Ctrl IsNot Nothing Then
                    Dim l_MnuItem As MenuItem = l_Ctrl.MenuItem.Item("DeleteItem")
                    If l_MnuItem IsNot Nothing Then
                        l_MnuItem.SetCaptionKey("Unlock")
                        l_MnuItem.SetToolTipTextKey("Unlock")
                    End If
                End If
            Next
        Catch EX As Exception

        End Try

        ' Attaches the bar built in OnCreate as the lock grid's row context menu.
        locksTG = Host("TGLocks")
        If locksTG IsNot Nothing Then
            Dim b As MenuBar = m_MenuLocksGridRightClick.AssignedBar
            locksTG.RowContextMenu = b
        End If

    End Sub
    Protected Friend Overrides Sub OnMenuItemClickInternal(ByVal sender As MenuItem, ByVal Button As MouseButtons)

        ' Only "Unlock" gets extra work; the base handler still runs afterwards for every key.
        Select Case sender.Key
            Case "Unlock"
                UnlockItems()
        End Select

        MyBase.OnMenuItemClickInternal(sender, Button)
    End Sub
    Protected Overrides Sub OnControlEvent(ByVal sender As Forms.Control, ByVal e As ControlEventArg)

        MyBase.OnControlEvent(sender, e)

        Select Case sender.Name
            Case "TGLocks"
                Select Case e.Name
                    ' The base handler has already run. Marking the event handled keeps the grid's
                    ' delete from being treated as a deletion, and unlocking runs instead.
                    Case "MenuItem.DeleteItem"
                        e.Handled = True
                        UnlockItems()
                End Select
        End Select
    End Sub


    ''' <summary>
    ''' Checks every row of the lock grid's table. Each selected row adds an unlock of its item ID,
    ''' business object ID and instance GUID to one script inside a transaction. Example: three
    ''' selected rows give a count of 3, the message key "RemoveLocksQuestion" and LockCount "3";
    ''' one row gives "RemoveLockQuestion". With no selection there is no question and no refresh.
    ''' </summary>
    Private Sub UnlockItems()
        Dim l_TGLocks As TreeGrid = Host("TGLocks")
        Dim l_Table As Table = l_TGLocks.InnerTable
        Dim l_ItemCounter As Integer
        Dim l_DBScript As DBScript = Application.CreateDBScript
        l_DBScript.AddBeginTransaction()
        For l_Index As Integer = 0 To l_Table.RowCount - 1
            If l_Table.Rows.Selected(l_Index) Then

                Portal.UnlockItem(l_DBScript, CLng(l_Table.GetValue(l_Index, "ItemLock_Item_ID")), CLng(l_Table.GetValue(l_Index, "ItemLock_Item_BOID")), CStr(l_Table.GetValue(l_Index, "ItemLock_InstanceGuid")))
                l_ItemCounter += 1


            End If
        Next
        ' The commit is queued after all unlocks, so the selected locks are released together.
        l_DBScript.AddCommitAllTransactionsOnExecute()

        If l_ItemCounter > 0 Then
            Dim l_Htable As Hashtable = New Hashtable
            Dim l_key As String = "RemoveLockQuestion"
            l_Htable.Add("LockCount", CStr(l_ItemCounter))
            If l_ItemCounter > 1 Then
                l_key = "RemoveLocksQuestion"
            End If

            Dim l_Interactive As IInteractive = Nortavex.ContainerFactory.GetItem(Of IInteractive)(Nothing)
            l_Interactive.Init(Me)
            ' The script runs only on Ok; on Cancel the queued unlocks are discarded when the
            ' script is disposed.
            If l_Interactive.Ask(New AskInformationInfo(Of OkCancelResult) With {.Message = l_key, .ReplaceTable = l_Htable}) = OkCancelResult.Ok Then
                l_DBScript.Execute()
            End If
            ' Reloads the grid whatever the user answered.
            l_TGLocks.RefreshData()
        End If
        l_DBScript.Dispose()
    End Sub

    ''' <summary>
    ''' Ignores all event types except login and logout. It flags only when the page is visible and
    ''' the sessions grid has already been displayed.
    ''' </summary>
    Private Sub m_Port_ServerEvent(ByVal se As BW2Global.ServerEvent) Handles m_Port.ServerEvent
        Dim l_EventType As ServerEventEnum = CType(se.ServerEvent_Type_ID, ServerEventEnum)
        Select Case l_EventType
            Case ServerEventEnum.LogoutEvent, _
                ServerEventEnum.LoginEvent
                If Visible AndAlso Host IsNot Nothing AndAlso Host("TGSessions") IsNot Nothing AndAlso Not Host("TGSessions").NotYetVisible Then
                    m_TGSessionsRefreshNeeded = True
                End If

        End Select
    End Sub

    Private Sub m_Port_ServerEventUpdateComplete() Handles m_Port.ServerEventUpdateComplete
        If m_TGSessionsRefreshNeeded Then
            ' Each flag is reset after its reload, so a later batch of events can trigger the next
            ' refresh.
            CType(Host("TGSessions"), TreeGrid).RefreshData()
            m_TGSessionsRefreshNeeded = False
        End If

        If m_TGLocksRefreshNeeded Then
            CType(Host("TGLocks"), TreeGrid).RefreshData()
            m_TGLocksRefreshNeeded = False
        End If

    End Sub


    ''' <summary>
    ''' ItemLocked and ItemUnlocked share this logic: they only flag the lock grid, and the reload
    ''' waits for ServerEventUpdateComplete.
    ''' </summary>
    Private Sub m_App_ItemLocked1(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo) Handles m_App.ItemLocked
        If Visible AndAlso Host IsNot Nothing Then
            Dim l_Control As Forms.Control = Host("TGLocks")
            If l_Control IsNot Nothing AndAlso Not l_Control.NotYetVisible Then
                m_TGLocksRefreshNeeded = True
            End If
        End If


    End Sub

    Private Sub m_App_ItemUnlocked1(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo) Handles m_App.ItemUnlocked
        If Visible AndAlso Host IsNot Nothing Then
            Dim l_Control As Forms.Control = Host("TGLocks")
            If l_Control IsNot Nothing AndAlso Not l_Control.NotYetVisible Then
                m_TGLocksRefreshNeeded = True
            End If
        End If
    End Sub
End Class
End Namespace
