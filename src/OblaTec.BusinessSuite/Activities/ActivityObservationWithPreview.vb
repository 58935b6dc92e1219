' Adds a CloseObservation action to an activity preview view. The action appears in the row
' context menu of the TreeGridSearchResult grid and in the menu this class provides, where it is
' placed right after the grid's DeleteItem entry. Running it opens the selected items, sets
' Activity_MonitoringCompleted to 1 on each one, and saves and closes them. The menus come from a
' TreeGridMenuProvider wrapped around the grid and created after layout. Its MenuChanged event is
' passed on as this class's own.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BusinessSuite.Activities

Namespace Activities

    Public Class ActivityObservationWithPreview
      Inherits ActivityWithPreview
        Implements IMenuProvider


        Public Event MenuChanged As IMenuProvider.MenuChangedEventHandler Implements OblaTec.BW2Browser.Controls.IMenuProvider.MenuChanged
        ''' <summary>
        ''' Created in OnLayoutComplete once the grid exists; GetMenus and GetSupportedMenuKeys read
        ''' from it.
        ''' </summary>
        Private WithEvents m_TGActivitiesMenuProvider As TreeGridMenuProvider

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            ' Registered once here so OnControlEvent and GetMenus can look it up by key.
            Menus.Add("CloseObservation", "CloseObservation", "status_completed")
        End Sub

        Protected Overrides Sub OnLayoutComplete()
            MyBase.OnLayoutComplete()

            Try
                ' The cast throws if the grid is absent or of another type; the exception is
                ' logged and layout goes on.
                m_TGActivitiesMenuProvider = New TreeGridMenuProvider(CType(Host.Control("TreeGridSearchResult"), TreeGrid))

            Catch ex As Exception
                Portal.Trace.Log(ex, Me)
            End Try

        End Sub

        Protected Overrides Sub OnMenuItemClick(Key As String, button As System.Windows.Forms.MouseButtons)
            MyBase.OnMenuItemClick(Key, button)
            ' Base handling runs first; CloseObservation then needs a selected item.
            If SelectedItemID = 0 Then
                Return
            End If
            If Key = "CloseObservation" Then
                Dim boids() As Long = Nothing
                ' boids is passed to GetSelectedIDs and then to OpenItems together with the
                ' selected ids.
                Dim openedItems = Portal.OpenItems(DirectCast(Host.Control("TreeGridSearchResult"), TreeGrid).GetSelectedIDs(boids), boids)
                Try
                    For i = 0 To openedItems.GetUpperBound(0)
                        openedItems(i).Properties("Activity_MonitoringCompleted").Value = 1
                    Next
                Finally
                    ' Runs even if setting a property throws, so items already opened are still
                    ' saved and closed.
                    Portal.SaveAndCloseItems(openedItems)
                End Try
            End If

        End Sub

        Protected Overrides Sub OnControlEvent(sender As Forms.Control, e As Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)

            If sender.Name = "TreeGridSearchResult" Then

                ' The context menu is rebuilt on each show and holds only CloseObservation.
                If TypeOf e Is BW2Browser.Controls.TreeGrid.OnShowContextMenu Then

                    Dim tg = DirectCast(sender, BW2Browser.Controls.TreeGrid), aSelectedIDs As Long()

                    aSelectedIDs = tg.GetSelectedIDs()

                    Dim menubarContext As MenuBar = New MenuBar()
                    menubarContext.Add(Menus("CloseObservation"))
                    tg.RowContextMenu = menubarContext

                End If

            End If

        End Sub

        Public Overrides Function GetMenuProvider() As IMenuProvider
            Return Me
        End Function

        ''' <summary>
        ''' Passes grid menu changes on, so listeners of this provider refresh.
        ''' </summary>
        Private Sub m_TGMenuProvider_MenuChanged(sender As Object, args As EventArgs) Handles m_TGActivitiesMenuProvider.MenuChanged
            RaiseEvent MenuChanged(Me, args)
        End Sub

        Public Function GetMenus() As IEnumerable(Of OblaTec.BW2Browser.Tools.MenuItem) Implements IMenuProvider.GetMenus
            Dim menuList = New List(Of MenuItem)()
            menuList.AddRange(m_TGActivitiesMenuProvider.GetMenus())
            ' n ends at the DeleteItem index, or at Count when there is none, in which case
            ' nothing is inserted. Example: keys New, DeleteItem, Print give n = 1, so
            ' CloseObservation goes to index 2.
            Dim n = 0
            For n = 0 To menuList.Count - 1
                If String.Compare(menuList(n).Key, "DeleteItem", True) = 0 Then
                    Exit For
                End If
            Next

            ' The entry is also left out when the grid has no selected item.
            If n < menuList.Count AndAlso Host.Control("TreeGridSearchResult").SelectedItemID <> 0 Then
                menuList.Insert(n + 1, Menus("CloseObservation"))
            End If

            Return menuList
        End Function

        Public Function GetSupportedMenuKeys() As IEnumerable(Of String) Implements IMenuProvider.GetSupportedMenuKeys
            Dim listSupportedMenuKeys As List(Of String) = New List(Of String) From {
          "CloseObservation"
       }

            ' Own key first, then every key the grid provider supports.
            listSupportedMenuKeys.AddRange(m_TGActivitiesMenuProvider.GetSupportedMenuKeys())

            Return listSupportedMenuKeys
        End Function

        Public Function GetOwnerBusinessObjectGuid() As String Implements IMenuProvider.GetOwnerBusinessObjectGuid
            Return BusinessObject.GUID
        End Function

    End Class

End Namespace
