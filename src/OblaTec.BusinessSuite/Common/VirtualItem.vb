' Shows one row of a Table as an editable dialog item and writes the edits back into that row.
' ShowDialog creates the item and calls Setup. Setup builds properties either from the table's own
' columns (BOID 0) or from the business object info for BOID. The save commands call MySave, which
' copies property values into the row and, when a TreeGrid is attached, stamps a fresh ID on the
' row and selects it. Save buttons appear only when Setup took the BOID branch, because the
' toolbar checks m_boi.
Namespace Common


    Public Class VirtualItem
        Inherits OblaTec.BusinessSuite.BusinessSuiteBase

        Private m_table As OblaTec.BW2Browser.Tools.Table
        Private m_index As Integer
        Private m_boi As OblaTec.BW2Browser.Infos.BusinessObjectInfo
        Private m_tg As OblaTec.BW2Browser.Controls.TreeGrid

        Private Shared m_gid As Long = 1
        Private Shared m_lock As New Object

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()


            Me.Menus.Add("RT_SaveAndClose", "SaveAndClose", "GenSaveClose", "")
            Me.Menus.Add("RT_Save", "Save", "disk", "")
        End Sub

        ''' <summary>
        ''' Returns True only when the dialog ends with OK, which RT_SaveAndClose sets. The item is
        ''' closed on every result.
        ''' </summary>
        Public Overloads Shared Function ShowDialog(item As OblaTec.BW2Browser.BusinessObjects.BusinessItem, TG As OblaTec.BW2Browser.Controls.TreeGrid, table As OblaTec.BW2Browser.Tools.Table, index As Integer, BOID As Long, VBOGUID As String) As Boolean
            Dim vi As OblaTec.BusinessSuite.Common.VirtualItem
            Dim res As Boolean = False

            ' The created item is assigned to a VirtualItem variable, so VBOGUID has to name an
            ' item type that is one.
            vi = item.CreateItem(VBOGUID, False)
            vi.m_tg = TG

            vi.Setup(table, index, BOID)

            Select Case vi.ShowDialog()
                Case OblaTec.BW2Browser.BusinessObjects.BusinessItem.BW2DialogResult.OK
                    vi.Close()
                    res = True
                Case Else
                    vi.Close()
            End Select

            Return res
        End Function

        Private Sub Setup(table As OblaTec.BW2Browser.Tools.Table, index As Integer, BOID As Long)

            m_table = table
            m_index = index

            ' With BOID 0, properties come from the table's columns and are read from row 0, not
            ' from index. Each OriginalValue is set to the loaded value and MarkAsUnchanged
            ' follows, so the item starts unmodified.
            If BOID = 0 Then
                For i As Integer = 0 To table.Columns.Count - 1
                    If Not Me.Properties.Exists(table.Columns.Column(i).Name) Then
                        Me.Properties.Add(table.Columns.Column(i).Name, OblaTec.BW2Browser.BusinessObjects.BusinessProperties.GetPropertyDatatype(table.Columns.Column(i).DataType), True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
                    End If

                    If table.Columns.Column(i).DataType = OblaTec.BW2Global.DataTypeEnum.tString Then
                        Me.Properties(table.Columns.Column(i).Name).Value = Trim(table.GetValue(0, i))
                    Else
                        Me.Properties(table.Columns.Column(i).Name).Value = table.GetValue(0, i)
                    End If
                    Me.Properties(table.Columns.Column(i).Name).OriginalValue = Me.Properties(table.Columns.Column(i).Name).Value
                Next

                Me.MarkAsUnchanged()
                m_boi = Nothing
            Else

                m_boi = Portal.ConfigurationInfo.BusinessObjectInfos(BOID)

                ' This is taken before the loop, so an empty table gets a column for every newly
                ' added property, not only the first.
                Dim noColumns As Boolean = m_table.Columns.Count = 0

                Dim pi As OblaTec.BW2Browser.Infos.PropertyInfo
                For i As Integer = 0 To m_boi.PropertyInfos.Count - 1
                    pi = m_boi.PropertyInfos(i)
                    If Not Me.Properties.Exists(pi.Name) Then
                        With Me.Properties.Add(pi.Name, pi.DataType, True, pi.PropertyContentType, 0)
                            .BrowseGUID = pi.BrowseGUID

                            If index >= 0 AndAlso table IsNot Nothing AndAlso table.Columns.Exists(pi.Name) Then
                                ' A failing read is swallowed and leaves the property at its
                                ' initial value.
                                Try
                                    .Value = table.GetValue(index, pi.Name)
                                Catch
                                End Try
                            ElseIf noColumns Then
                                table.Columns.Add(pi.Name, OblaTec.BW2Browser.BusinessObjects.BusinessItem.DatatypeFromPropertyType(pi.DataType))
                            End If
                        End With
                    End If
                Next
            End If

        End Sub

        Protected Overrides Sub OnFillToolBar()
            MyBase.OnFillToolBar()

            If m_boi IsNot Nothing Then

                Me.Host.ToolBar.Add(Me.Menus("RT_SaveAndClose"), True, 0)
                Me.Host.ToolBar.Add(Me.Menus("RT_Save"), False, 0)
                Me.Host.ToolBar.AddSeparator()

            End If


        End Sub

        Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As System.Windows.Forms.MouseButtons)

            Select Case Key

                ' Setting DialogResult to OK is what makes the shared ShowDialog return True.
                Case "RT_SaveAndClose"
                    Me.MySave()
                    Me.DialogResult = OblaTec.BW2Browser.BusinessObjects.BusinessItem.BW2DialogResult.OK

                Case "RT_Save"
                    Me.MySave()

            End Select


            ' Every key, handled here or not, is also passed to the base handler.
            MyBase.OnMenuItemClick(Key, button)
        End Sub

        Private Sub MySave()
            ' Index -1 means a new row. With 3 rows, index becomes 3 and one row is appended at
            ' that position.
            If m_index = -1 Then
                m_index = m_table.RowCount
                m_table.Rows.Add(1)
            End If

            For i As Integer = 0 To m_table.Columns.Count - 1
                If Me.Properties.Exists(m_table.Columns.Column(i).Name) Then
                    Dim v As Object = Me.Properties(m_table.Columns.Column(i).Name).Value
                    ' Columns ending in _boid, in any letter case, get m_boi.ID instead of the
                    ' property value.
                    If m_table.Columns.Column(i).Name.EndsWith("_boid", StringComparison.InvariantCultureIgnoreCase) Then v = m_boi.ID
                    m_table.SetValue(m_index, i, v)
                End If
            Next

            m_table.CurrentRowIndex = m_index

            If m_tg IsNot Nothing Then
                ' Each save with a grid attached takes a new ID, so saving twice replaces the
                ' row's ID. The grid is refreshed before selection moves to that ID.
                Dim id As Long = GenerateID()
                m_table.SetValue(m_index, m_tg.IDColumn, id)
                m_tg.RefreshDataLocal()
                m_tg.SelectedItemID = id
            End If
        End Sub

        ''' <summary>
        ''' Finally runs after the return value is taken, so callers get 1, 2, 3 in order. The lock
        ''' keeps two callers from getting the same value.
        ''' </summary>
        Private Shared Function GenerateID() As Long
            SyncLock m_lock
                Try
                    Return m_gid
                Finally
                    m_gid += 1
                End Try
            End SyncLock
        End Function


        ''' <summary>
        ''' Drops the references to the grid, table and info that Setup and ShowDialog stored.
        ''' </summary>
        Protected Overrides Sub OnDispose()

            m_tg = Nothing
            m_table = Nothing
            m_boi = Nothing

        End Sub
    End Class

End Namespace
