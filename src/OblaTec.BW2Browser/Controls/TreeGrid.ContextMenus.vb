Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls.Grid
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools

Namespace Controls

    Partial Public Class TreeGrid

        ''' <summary>
        ''' The "new item" drop-down button: one entry per business object of the grid (the
        ''' members of a group) whose items the user may create, keyed by the business object's
        ''' GUID. The last chosen entry (m_SelectedNewItemGUID) is preselected. Nothing is added
        ''' when there is nothing to create.
        ''' </summary>
        Private Sub AddDropDownButton_New(ByVal MenuItem As MenuItem)
            Dim browseable As IBrowseable = DefaultBusinessObjectInfo
            If browseable Is Nothing OrElse Container Is Nothing OrElse Container.BusinessItem Is Nothing Then Return

            Dim candidates As BusinessObjectInfo()
            If TypeOf browseable Is BusinessObjectGroupInfo Then
                candidates = DirectCast(browseable, BusinessObjectGroupInfo).Members()
            ElseIf TypeOf browseable Is BusinessObjectInfo Then
                candidates = {DirectCast(browseable, BusinessObjectInfo)}
            Else
                Return
            End If

            Dim dropdownmenu As MenuItem = New Menus(Container.BusinessItem, False).Add("DropDownNewItems")
            For Each boi As BusinessObjectInfo In candidates.OrderBy(Function(b) b.CurrentCaption)
                Dim sg As String = boi.SecurityGroupGUID
                If Not String.IsNullOrEmpty(sg) AndAlso sg <> "@!ADMIN" AndAlso Not m_Portal.User.HasPermission(sg, Nortavex.ObjectModel.ItemPermission.ViewCreate, boi) Then Continue For
                Dim mi As MenuItem = dropdownmenu.Add(boi.GUID, "", boi.PictureKey, "TTTGridNewItem")
                mi.CurrentCaption = boi.CurrentCaption
            Next
            Dim items As MenuItem() = dropdownmenu.GetChildren()
            If items.Length = 0 Then Return

            Dim selected As MenuItem = items(0)
            If Not String.IsNullOrEmpty(m_SelectedNewItemGUID) AndAlso dropdownmenu.KeyExists(m_SelectedNewItemGUID) Then
                selected = dropdownmenu.Item(m_SelectedNewItemGUID)
            End If
            MenuItem.AddDropDownButton("NewItem", items, "TTTGridNewItem", selected, "New")
        End Sub

        ''' <summary>
        ''' Adds a submenu "AddColumn" to the header context menu with one entry per column of the
        ''' pool (columns the user has hidden), keyed "AddColumn" + the header's GUID; choosing one
        ''' moves it in front of the clicked header. Nothing is added when the pool is empty.
        ''' </summary>
        Private Sub AddColumns(ByVal ContextMenu As MenuBar, ByVal Items As MenuItem, ByRef ItemsAdded As Integer)
            If m_PoolHeaders Is Nothing OrElse m_PoolHeaders.Count = 0 Then Return
            Dim parent As MenuItem
            If Items.KeyExists("AddColumn") Then
                parent = Items.Item("AddColumn")
                parent.Clear()
            Else
                parent = Items.Add("AddColumn", "BW2GridAddColumn", "grid_columnadd", "TTTGridAddColumn")
            End If
            Dim headers As New List(Of TGHeaders.TGHeader)
            For i As Integer = 0 To m_PoolHeaders.Count - 1
                headers.Add(m_PoolHeaders(i))
            Next
            For Each h As TGHeaders.TGHeader In headers.OrderBy(Function(x) x.Caption)
                Dim guid As String = CType(h, IInternalUpdatableGridColumnInfo).Guid
                Dim mi As MenuItem = parent.Add("AddColumn" & guid, "", "", "")
                mi.CurrentCaption = h.Caption
            Next
            ContextMenu.Add(parent)
            ItemsAdded += 1
        End Sub

        ''' <summary>
        ''' In link mode: adds "FilterSelectedRow", which puts a filter on the selected row's item
        ''' (its ID) into the filter bar. Returns True when the entry was added (a row with an ID is
        ''' selected and the grid has a filter bar).
        ''' </summary>
        Private Function AddSelectedIDFilter(ByVal ContextMenu As MenuBar, ByVal AddSeparator As Boolean) As Boolean
            If m_TB_FilterBar Is Nothing OrElse m_Table Is Nothing OrElse Not m_Table.Columns(m_IDColumn) Then Return False
            Dim row As Integer = m_Table.CurrentRowIndex
            If row < 0 OrElse row >= m_Table.RowCount Then Return False
            Dim id As Long = CLng(m_Table.GetValue(row, m_IDColumn))
            If id = 0 Then Return False
            If Not MenuItem.KeyExists("FilterSelectedRow") Then Return False

            Dim filter As New SimpleSQLFilter()
            filter.SQLRestriction = m_IDColumn & " = " & id.ToString(Globalization.CultureInfo.InvariantCulture)
            filter.Caption = m_Portal.BusinessItemTextService.GetText(id)
            filter.ToolTipText = filter.Caption
            filter.PictureKey = "filter"
            filter.TemporaryFilterWithoutHistory = True

            Dim mi As MenuItem = MenuItem.Item("FilterSelectedRow")
            mi("SelectedFilter") = filter
            If AddSeparator Then ContextMenu.AddSeparator()
            ContextMenu.Add(mi)
            Return True
        End Function

    End Class

End Namespace
