' Edits one row of an in-memory TreeGrid table through a dialog item built from a virtual business
' object, then writes the item's property values back into that row or into a newly appended one.
' ShowDialog creates the item, stores the grid, table, row index and business object info in its
' fields, and shows it; the save menu entries call MySave, which relies on those fields.
' SaveToTable performs the same write-back for any item against a grid's inner table. New rows
' take IDs from a shared counter that starts at 10000. After each save the grid is refreshed
' locally and its selection is either restored or moved to the new row.
#Region "Imports directives"
Imports System.Windows.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Controls.TreeGrid
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Infos
#End Region

Namespace PublicObjects
Partial Public Class VirtualItem
    Inherits BusinessItem

    ''' <summary>
    ''' ShowDialog sets these fields, OnSetObject can also set m_boi through the key BOI, MySave
    ''' reads them, and OnDispose clears them.
    ''' </summary>
    Protected m_table As Table
    ''' <summary>
    ''' This is the row being edited. A value of -1 means a new row is appended on the first save;
    ''' after that the field holds the new row's index, so later saves update that row.
    ''' </summary>
    Protected m_index As Integer
    Protected m_boi As BusinessObjectInfo
    Protected m_tg As TreeGrid 'ListView in this context

#Region "ShowDialog (TreeGrid)"

    Public Overloads Shared Function ShowDialog(ByVal item As BusinessItem,
                                      ByVal TG As TreeGrid,
                                      ByVal table As Table,
                                      ByVal index As Integer,
                                      ByVal BOID As Long,
                                      ByVal VBOGUID As String,
                                      Optional ByVal OpenReadOnly As Boolean = False) As Boolean
        ' The item is created from VBOGUID while m_boi comes from BOID, and MySave writes m_boi's
        ' ID into columns ending in _boid.
        Dim vitem As VirtualItem = item.CreateItem(VBOGUID, False)

        vitem.m_tg = TG
        vitem.m_boi = vitem.Portal.ConfigurationInfo.BusinessObjectInfos(BOID)

        'Getting the table that contains the VBO
        vitem.m_table = table
        vitem.m_index = index

        Setup(vitem, table, index, BOID)

        ' ReadOnly is only ever set to True here; it is never reset to False.
        If OpenReadOnly Then
            vitem.ReadOnly = OpenReadOnly
        End If

        ' The item is closed on either result. The return value only reports whether the dialog
        ' ended with OK, which RT_SaveAndClose sets after saving.
        If vitem.ShowDialog() = BusinessItem.BW2DialogResult.OK Then
            vitem.Close()
            Return True
        Else
            vitem.Close()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Adds a column for each property of the business object that the table does not already have,
    ''' typed from the property's data type. Existing columns keep their type.
    ''' </summary>
    Public Shared Sub SetupTable(ByVal portal As Portal,
                                 ByVal table As Table,
                                 ByVal boid As Long)
        Dim boi As BusinessObjectInfo
        Dim pi As PropertyInfo
        Dim i As Integer

        'Setup the table
        boi = portal.ConfigurationInfo.BusinessObjectInfos(boid)
        For i = 0 To boi.PropertyInfos.Count - 1
            pi = boi.PropertyInfos(i)
            If Not table.Columns(pi.Name) Then
                table.Columns.Add(pi.Name, BusinessItem.DatatypeFromPropertyType(pi.DataType))
            End If
        Next
    End Sub

#End Region

#Region "Create"

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()

        Menus.Add("RT_SaveAndClose", "SaveAndClose", "GenSaveClose", "")
        Menus.Add("RT_Save", "Save", "disk", "")
    End Sub

#End Region


#Region "Toolbar"

    Protected Overrides Sub OnFillToolBar()
        MyBase.OnFillToolBar()
        HOST.ToolBar.Add(Menus("RT_SaveAndClose"), True, 0)
        HOST.ToolBar.Add(Menus("RT_Save"), False, 0)
        HOST.ToolBar.AddSeparator()
    End Sub

    ''' <summary>
    ''' Both keys save before the base handler runs, but only RT_SaveAndClose sets OK, which
    ''' ShowDialog treats as success.
    ''' </summary>
    Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As System.Windows.Forms.MouseButtons)
        Select Case Key
            Case "RT_SaveAndClose"
                MySave()
                DialogResult = BW2DialogResult.OK
            Case "RT_Save"
                MySave()
        End Select
        MyBase.OnMenuItemClick(Key, button)
    End Sub
#End Region


#Region "Save"

    ''' <summary>
    ''' Copies every table column whose name matches an item property into row m_index, skipping the
    ''' grid's ID column. Names are compared after lowercasing in the invariant culture. Columns
    ''' ending in _boid receive m_boi.ID instead of the property value.
    ''' </summary>
    Private Sub MySave()
        Dim isNewRow As Boolean = False
        Dim newid As Long
        Dim i As Integer
        ' The new row's index is the old row count, so a table with 3 rows gets index 3. The new
        ' ID is drawn before any values are written.
        If m_index = -1 Then
            m_index = m_table.RowCount
            m_table.Rows.Add(1)
            isNewRow = True
            newid = GenerateID()
        End If
        Dim s As String = m_tg.IDColumn.ToLower(System.Globalization.CultureInfo.InvariantCulture)
        For i = 0 To m_table.Columns.Count - 1
            Dim sp As String = m_table.Columns.Column(i).Name.ToLower(System.Globalization.CultureInfo.InvariantCulture)
            If Properties.Exists(sp) AndAlso sp <> s Then
                Dim o As Object = Properties.Item(sp).Value
                If sp.EndsWith("_boid") Then
                    o = m_boi.ID
                End If
                m_table.SetValue(m_index, i, o)
            End If
        Next

        ' A new row becomes current and is selected by its generated ID after the refresh. An
        ' existing row keeps the grid's previous selection and current row index.
        If isNewRow Then
            m_table.CurrentRowIndex = m_index
            'Setting ID.. the only value not in the VBO
            m_table.SetValue(m_index, m_tg.IDColumn, newid)

            m_tg.RefreshDataLocal()
            m_tg.SelectedItemID = newid
        Else
            'Save TG Position
            Dim oldItemID As Long = m_tg.SelectedItemID
            m_tg.RefreshDataLocal()
            m_tg.SelectedItemID = oldItemID
            m_tg.InnerTable.CurrentRowIndex = m_index
        End If
    End Sub

    ''' <summary>
    ''' Unlike MySave, columns are matched by exact name, and the value depends on property flags.
    ''' BOID properties take the business object ID; ID properties take the generated ID for a new
    ''' row or keep the row's stored value otherwise; all other properties copy their value.
    ''' </summary>
    Public Shared Sub SaveToTable(ByVal item As BusinessItem,
                                  ByVal TG As TreeGrid,
                                  Optional ByVal index As Integer = -1)
        Dim isNewRow As Boolean = False
        Dim i As Integer

        'Getting the table that contains the VBO
        Dim table As Table = TG.InnerTable

        Dim newid As Long
        If index = -1 Then
            index = table.RowCount
            table.Rows.Add(1)
            isNewRow = True
            newid = GenerateID()
        End If

        'Filling the item with the row's values
        For i = 0 To table.Columns.Count - 1
            If item.Properties.Exists(table.Columns.Column(i).Name) Then
                Dim o As Object = item.Properties.Item(table.Columns.Column(i).Name).Value
                If item.Properties.Item(table.Columns.Column(i).Name).IsBOID Then
                    ' A VirtualItem uses m_boi, which comes from BOID or OnSetObject, rather than
                    ' its BusinessObject.
                    If TypeOf (item) Is VirtualItem Then
                        'item created trough ShowVirtualDialog (sub /function).
                        o = CType(item, VirtualItem).m_boi.ID
                    Else
                        'normal use of item.CreateItem
                        o = item.BusinessObject.ID
                    End If
                ElseIf item.Properties.Item(table.Columns.Column(i).Name).IsID Then
                    If isNewRow Then
                        o = newid
                    Else
                        o = table.GetValue(index, i)
                    End If
                End If
                table.SetValue(index, i, o)
            End If
        Next
        ' The ID column is written with newid even when no ID property matched it in the loop.
        If isNewRow Then
            table.SetValue(index, TG.IDColumn, newid)
            table.CurrentRowIndex = index
            TG.RefreshDataLocal()
            TG.SelectedItemID = newid
        Else
            TG.RefreshDataLocal()
        End If
    End Sub

    ''' <summary>
    ''' This counter is shared by every VirtualItem in the process, and the lock ensures that
    ''' concurrent callers receive distinct values.
    ''' </summary>
    Private Shared m_gid As Long = 10000
    Private Shared m_lock As New Object
    Private Shared Function GenerateID() As Long
        SyncLock m_lock
            ' The Finally block runs after the return value has been taken, so the caller gets the
            ' current value and the counter then advances. The first call returns 10000 and the
            ' second returns 10001.
            Try
                Return m_gid
            Finally
                m_gid += 1
            End Try
        End SyncLock
    End Function
#End Region


#Region "Dispose"

    Protected Overrides Sub OnDispose()
        m_tg = Nothing
        m_table = Nothing
        m_boi = Nothing
    End Sub
#End Region


#Region "SetObject"

    ''' <summary>
    ''' Key BOI replaces the business object info that MySave uses for _boid columns and that
    ''' SaveToTable uses for BOID properties.
    ''' </summary>
    Protected Overrides Sub OnSetObject(ByVal key As String, ByVal obj As Object)
        If key = "BOI" Then
            m_boi = obj
        End If
        MyBase.OnSetObject(key, obj)
    End Sub
#End Region

End Class

End Namespace
