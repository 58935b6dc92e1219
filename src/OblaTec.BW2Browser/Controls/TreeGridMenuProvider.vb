' Builds the list of menu keys a TreeGrid supports and supplies the matching menu items to the
' host. The constructor parses RibbonMenuKeys as a leading byte of built-in action flags followed
' by extra semicolon-separated keys. It then strips those keys from the grid's own toolbar, and
' repeats this after each layout restore. GetMenus resolves each key first among the grid's menu
' items, then in the owning business item's menus. It leaves out instance-only keys when no item
' is selected. A grid event is forwarded as MenuChanged so hosts can ask again.
Option Explicit On
Option Strict On

Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Forms

Namespace Controls

Public Class TreeGridMenuProvider
    Implements IMenuProvider

    Private Const ActionKeyNewItem As String = "NewItem"
    Private Const ActionKeyDeleteItem As String = "DeleteItem"
    Private Const ActionKeyObjectActions As String = "ObjectActions"
    Private Const ActionKeyMarkItemRead As String = "MarkItemRead"
    Private Const ActionKeyMarkItemUnRead As String = "MarkItemUnRead"
    ''' <summary>
    ''' Keys that need a selected object instance; they are skipped when nothing is selected and in
    ''' the toolbar cell search.
    ''' </summary>
    Private Shared ReadOnly ObjectInstanceKeys As New HashSet(Of String) From {
        ActionKeyDeleteItem,
        ActionKeyObjectActions,
        ActionKeyMarkItemRead,
        ActionKeyMarkItemUnRead
    }

    Private WithEvents m_Grid As TreeGrid
    Private m_SupportedMenuKeys As List(Of String)

    Public Sub New(ByVal tg As TreeGrid)
        MyBase.New()
        Me.m_Grid = tg
        Me.m_SupportedMenuKeys = New List(Of String)
        If Me.m_Grid.RibbonMenuKeys IsNot Nothing Then
            ' Element 0 must parse as a byte to add built-in keys; if it does not, only the later
            ' elements are added.
            Dim arrRibbonMenuKeys() As String = m_Grid.RibbonMenuKeys.Split(";"c)
            Dim intAction As Byte = Nothing
            If Byte.TryParse(arrRibbonMenuKeys(0), intAction) Then
                ' Each flag bit maps to one key, except ReadUnread, which adds both the read and
                ' unread keys.
                If (intAction And TreeGrid.BuiltInActionFlags.NewItem) > 0 Then Me.m_SupportedMenuKeys.Add(ActionKeyNewItem)
                If (intAction And TreeGrid.BuiltInActionFlags.DeleteItem) > 0 Then Me.m_SupportedMenuKeys.Add(ActionKeyDeleteItem)
                If (intAction And TreeGrid.BuiltInActionFlags.ReadUnread) > 0 Then
                    m_SupportedMenuKeys.Add(ActionKeyMarkItemRead)
                    m_SupportedMenuKeys.Add(ActionKeyMarkItemUnRead)
                End If
                If (intAction And TreeGrid.BuiltInActionFlags.ObjectActions) > 0 Then Me.m_SupportedMenuKeys.Add(ActionKeyObjectActions)
            End If

            ' Starts at 1 because element 0 holds the flags, so a value without semicolons yields
            ' only built-in keys.
            For i As Integer = 1 To arrRibbonMenuKeys.Length - 1
                m_SupportedMenuKeys.Add(arrRibbonMenuKeys(i))
            Next

        End If
        RemoveSupportedMenuKeysFromToolbar(tg)
    End Sub

    Public Function GetMenus() As System.Collections.Generic.IEnumerable(Of Tools.MenuItem) Implements IMenuProvider.GetMenus
        ' A missing container or data provider counts as closed, so the call is cancelled rather
        ' than returning menus.
        If (m_Grid.Container?.ControlDataProvider?.IsClosed).GetValueOrDefault(True) Then
            Throw New BusinessObjects.BW2CancelledException("item is closed", Nothing)
        End If
        Dim OldID As Int64 = m_Grid.SelectedItemID
        Dim menusToEnable As New List(Of MenuItem)
        m_Grid.FillObjectActions()
        ' OldID is compared with Nothing, which for Int64 means 0, so an ID of 0 is treated as no
        ' selection.
        If OldID <> Nothing Then
            ' ******************below menus relate to a bo instance**************
            For Each MenuKey As String In Me.m_SupportedMenuKeys
                FindAndAddMenuItem(MenuKey, menusToEnable)
            Next
        Else
            ' *****************below menus relate to a bo definition**************
            For Each MenuKey As String In Me.m_SupportedMenuKeys
                If ObjectInstanceKeys.Contains(MenuKey) = False Then
                    FindAndAddMenuItem(MenuKey, menusToEnable)
                End If
            Next
        End If
        Return menusToEnable
    End Function

    Private Sub FindAndAddMenuItem(ByVal menuKey As String, ByVal menusToAdd As List(Of MenuItem))
        ' Grid-level items win over business item menus with the same key; keys found in neither
        ' place are dropped silently.
        If m_Grid.MenuItem(menuKey) IsNot Nothing Then
            'application level navigations
            menusToAdd.Add(m_Grid.MenuItem.Item(menuKey))
        ElseIf m_Grid.Container.BusinessItem IsNot Nothing Then
            Dim ownerMenu As MenuItem = m_Grid.Container.BusinessItem.Menus.FindMenuItem(menuKey)
            If ownerMenu IsNot Nothing Then
                menusToAdd.Add(ownerMenu)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fires after the grid queries menu item enabled state, whatever the handler name suggests.
    ''' </summary>
    Private Sub m_Grid_OnSelectionChanged(ByVal sender As Forms.Control) Handles m_Grid.AfterQueryMenuItemEnabled
        RaiseEvent MenuChanged(Me, EventArgs.Empty)
    End Sub

    Public Event MenuChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements IMenuProvider.MenuChanged

    Public Function GetSupportedMenuKeys() As System.Collections.Generic.IEnumerable(Of String) Implements IMenuProvider.GetSupportedMenuKeys
        ' Returns the live list built in the constructor, not a copy.
        Return Me.m_SupportedMenuKeys
    End Function

    Public Function GetOwnerBusinessObjectGuid() As String Implements IMenuProvider.GetOwnerBusinessObjectGuid
        If m_Grid.Container.BusinessItem IsNot Nothing Then
            Return m_Grid.Container.BusinessItem.BusinessObject.GUID
        End If
        ' Nothing when the container has no business item.
        Return Nothing
    End Function

    Private Sub m_Grid_RestoreLayoutComplete(ByVal sender As TreeGrid) Handles m_Grid.RestoreLayoutComplete
        ' Runs the same toolbar removal again once the grid has restored its layout.
        RemoveSupportedMenuKeysFromToolbar(sender)
    End Sub

    ''' <summary>
    ''' Depth-first search of the control tree for any control implementing IRibbon.
    ''' </summary>
    Private Function IsControlHasRibbonRecur(ByVal control As System.Windows.Forms.Control) As Boolean
        If control Is Nothing Then
            Return False
        End If
        If TypeOf control Is BW2Browser.IRibbon Then
            Return True
        End If
        For Each cnt As System.Windows.Forms.Control In control.Controls
            If IsControlHasRibbonRecur(cnt) Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Sub RemoveSupportedMenuKeysFromToolbar(ByVal tg As TreeGrid)
        Dim parentForm As System.Windows.Forms.Form = tg?.Container?.Host?.GetForm
        ' Removal is skipped only when a form is found and it holds no ribbon; if no form is
        ' found, removal still runs.
        If parentForm IsNot Nothing AndAlso
            Not IsControlHasRibbonRecur(parentForm) Then
            Exit Sub
        End If
        For Each key As String In m_SupportedMenuKeys
            ' Top-level toolbar items are removed directly; otherwise each cell's layout is
            ' searched for the key.
            Dim mnu As MenuItem = tg.ToolBar(key)
            If mnu IsNot Nothing Then
                tg.ToolBar.Remove(mnu)
            Else
                If ObjectInstanceKeys.Contains(key) = False Then
                    'search in toobar base bar for items
                    For i As Integer = 0 To tg.ToolBar.CellCount - 1
                        Dim cell As ToolBarCell = tg.ToolBar.Cell(i)
                        Dim bb As BarBody = cell.GetItemByKey(key)
                        If bb IsNot Nothing Then
                            mnu = bb.Item
                            If mnu IsNot Nothing Then
                                cell.m_Layout.Remove(mnu)
                            End If
                        End If
                    Next
                End If
            End If
        Next
    End Sub
End Class
End Namespace
