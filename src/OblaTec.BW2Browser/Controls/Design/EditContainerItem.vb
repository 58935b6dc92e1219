' Edits a container's design-time settings as a business item. It registers the container and
' active-page properties and menus, then after layout binds three host tree grids to in-memory
' tables: SQL replacements, container roles and active-page roles. The SQLReplace property is a
' flat string of From/To pairs. SetSQLReplaceTable parses it into m_tbSQLReplace, and edits to
' that table flow back through its Changed event and SetSQLReplaceString, with m_Fill keeping the
' write-back from triggering a re-parse. Role rows are changed through dialog items made by
' CreateItem, and afterwards the role table is pushed to the form's selected Container through
' SetSecurityTable or SetActivePageSecurityTable.
Option Compare Binary
Option Strict On
Option Explicit On
Option Infer Off

Imports OblaTec.BW2Browser.Interfaces
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Forms

Namespace Controls.Design
    Friend Class EditContainerItem
        Inherits BusinessObjects.BusinessItem
        ''' <summary>
        ''' Table behind the TGSQLReplace grid, rebuilt by SetSQLReplaceTable. Because it is
        ''' WithEvents, assigning a new table moves the Changed handler to that table, so later
        ''' edits are serialized from the table currently shown.
        ''' </summary>
        Private WithEvents m_tbSQLReplace As Table
        ''' <summary>
        ''' True only while SetSQLReplaceString writes the SQLReplace property. OnPropertyChanged
        ''' then skips re-parsing, so the table being edited is not swapped for a fresh copy in the
        ''' middle of a change.
        ''' </summary>
        Private m_Fill As Boolean = False
        ''' <summary>
        ''' Role rows for the container itself. It is created with its columns in OnCreate, bound to
        ''' TGContainerRoles in OnLayoutComplete, and can be swapped through SetSecurityTable.
        ''' </summary>
        Private m_tbContainerSecurity As Table
        Private m_tbActivePageSecurity As Table
        ''' <summary>
        ''' These three fields hold the toolbar cell indexes returned by AddCell, into which each
        ''' grid's menu buttons are placed.
        ''' </summary>
        Private m_SQLReplace_TBC As Integer
        Private m_Container_TBC As Integer
        Private m_Page_TBC As Integer
        ''' <summary>
        ''' Declares every editable property and menu before layout. The menu keys given here must
        ''' match the keys looked up in OnLayoutComplete and handled in OnMenuItemClickInternal.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            Properties.Add("HideExpander", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
            ' The expand and visible choice lists fill integer properties, so the stored value is
            ' an integer that the ListItems offer as named choices.
            Dim LI As ListItems = New ListItems(New Forms.Container.ExpandType, True)
            Properties.Add("DefaultExpanded", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
            Properties("DefaultExpanded").ListItems = LI
            LI = New ListItems(New Forms.Container.VisibleType, True)
            Properties.Add("DefaultVisible", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
            Properties("DefaultVisible").ListItems = LI
            Properties.Add("Name", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString)
            Properties.Add("CollapsedCaptionKey", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString)
            Properties.Add("SecurityEnabled", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
            Properties.Add("HotKey", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString)
            Properties.Add("Tag1", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString)
            Properties.Add("Tag2", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString)
            Properties.Add("Tag3", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString)
            Properties.Add("PatternSourcePropertyName", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString)
            Properties.Add("PatternSourcePatternName", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString)
            Properties.Add("SQLReplace", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString)
            Properties.Add("KeepActivePage", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
            ' The security table is created and given its columns here so that OnLayoutComplete
            ' has a table ready to bind to TGContainerRoles.
            m_tbContainerSecurity = New Table
            EditControlMethods.AddSecurityFields(m_tbContainerSecurity)
            Properties.Add("AvailablePlattform", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
            Properties.Add("AvailableWeb", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
            ' Row is an integer with a lower bound of 1.
            With Properties.Add("Row", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
                .MinValue = "1"
            End With
            Properties.Add("ContainerGUID", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString).ReadOnly = True

            Properties.Add("ActivePageKey", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString)
            Properties.Add("ActivePageCaptionKey", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString)
            Properties.Add("ActivePageSecurityEnabled", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
            Properties.Add("ActivePageHotKey", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString)
            LI = New ListItems(New Forms.Container.VisibleType, True)
            Properties.Add("ActivePageDefaultVisible", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
            Properties("ActivePageDefaultVisible").ListItems = LI
            m_tbActivePageSecurity = New Table
            EditControlMethods.AddSecurityFields(m_tbActivePageSecurity)
            Properties.Add("ActivePageAvailablePlattform", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
            Properties.Add("ActivePageAvailableWeb", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
            ' GUID property picked through a browse list; the rule limits choices to registry
            ' entries whose content type is 'Boolean'.
            With Properties.Add("ActivePageRegistryKey", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tGUID)
                .BrowseGUID = "02882bf2-23fd-4e01-9fc0-9371c9f81b7e"
                .UserValidationRuleSQL = "RegistryEntry_ContentType='Boolean'"
            End With
            Properties.Add("ActivePageGUID", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString).ReadOnly = True

            Menus.Add("AddSQLReplace", "AddSQLReplace", "new", "TTTAddSSQLReplace")
            Menus.Add("RemoveSQLReplace", "RemoveSQLReplace", "delete", "TTTRemoveSQLReplace")
            Menus.Add("OpenContainerRoleWizard", "RoleWizard", "Wizard", "TTTOpenSecuritySettingWizard")
            Menus.Add("AddContainerRole", "AddRole", "New", "TTTAddContainerRole")
            Menus.Add("RemoveContainerRole", "RemoveRole", "Delete", "TTTRemoveContainerRole")
            Menus.Add("OpenActivePageRoleWizard", "RoleWizard", "Wizard", "TTTOpenSecuritySettingWizard")
            Menus.Add("AddActivePageRole", "AddRole", "New", "TTTAddActivePageRole")
            Menus.Add("RemoveActivePageRole", "RemoveRole", "Delete", "TTTRemoveActivePageRole")

        End Sub
        ''' <summary>
        ''' Runs once the host controls exist. It first builds the SQL replace table, which
        ''' SetSQLReplaceTable skips while Host is Nothing, and then gives each of the three grids a
        ''' toolbar cell with its menu buttons.
        ''' </summary>
        Protected Overrides Sub OnLayoutComplete()
            MyBase.OnLayoutComplete()
            SetSQLReplaceTable()
            Dim TG As TreeGrid
            TG = CType(Host("TGSQLReplace"), TreeGrid)
            m_SQLReplace_TBC = TG.ToolBar.AddCell(False)
            TG.ToolBar.Add(Menus("AddSQLReplace"), False, m_SQLReplace_TBC)
            TG.ToolBar.Add(Menus("RemoveSQLReplace"), False, m_SQLReplace_TBC)

            TG = CType(Host("TGContainerRoles"), TreeGrid)
            m_Container_TBC = TG.ToolBar.AddCell(False)
            TG.ToolBar.Add(Menus("AddContainerRole"), False, m_Container_TBC)
            TG.ToolBar.Add(Menus("RemoveContainerRole"), False, m_Container_TBC)
            TG.ToolBar.Add(Menus("OpenContainerRoleWizard"), False, m_Container_TBC)
            ' Binds the table created in OnCreate. SetSecurityTable can later replace both the
            ' field and this binding together.
            TG.InnerTable = m_tbContainerSecurity

            TG = CType(Host("TGActivePageRoles"), TreeGrid)
            m_Page_TBC = TG.ToolBar.AddCell(False)
            TG.ToolBar.Add(Menus("AddActivePageRole"), False, m_Page_TBC)
            TG.ToolBar.Add(Menus("RemoveActivePageRole"), False, m_Page_TBC)
            TG.ToolBar.Add(Menus("OpenActivePageRoleWizard"), False, m_Page_TBC)
            TG.InnerTable = m_tbActivePageSecurity

        End Sub
        ''' <summary>
        ''' Reacts to property edits. A new SQLReplace string is re-parsed unless the change came
        ''' from SetSQLReplaceString, and the two security flags enable or disable the matching role
        ''' grid.
        ''' </summary>
        Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessObjects.BusinessProperty, ByVal OldValue As Object)
            Select Case sender.Name
                Case "SQLReplace"
                    If m_Fill = False Then
                        SetSQLReplaceTable()
                    End If

                Case "SecurityEnabled"
                    If Host IsNot Nothing Then
                        Host("TGContainerRoles").Enabled = CType(sender.Value, Boolean)
                    Else
                        Exit Sub
                    End If
                Case "ActivePageSecurityEnabled"
                    If Host IsNot Nothing Then
                        Host("TGActivePageRoles").Enabled = CType(sender.Value, Boolean)
                    End If
                Case Else
                    Exit Sub
            End Select
        End Sub
        ''' <summary>
        ''' Dispatches toolbar menu clicks by key. Add and remove act on the in-memory tables and
        ''' refresh the grid, and each role change is then handed to the selected Container so the
        ''' designed control reflects the editor.
        ''' </summary>
        Protected Friend Overloads Overrides Sub OnMenuItemClickInternal(ByVal sender As MenuItem, ByVal Button As MouseButtons)
            Select Case sender.Key
                Case "AddSQLReplace"
                    ' Appends an empty row. It is not written back here: SetSQLReplaceString drops
                    ' rows whose From and To are both empty, so the pair reaches the property only
                    ' once a cell is filled.
                    m_tbSQLReplace.Rows.Add(1)
                    If Host IsNot Nothing Then
                        CType(Host("TGSQLReplace"), TreeGrid).RefreshData()
                    End If
                Case "RemoveSQLReplace"
                    ' CurrentRowIndex can be negative or past the end when no row is selected, so
                    ' the delete only runs for a valid index.
                    If m_tbSQLReplace.CurrentRowIndex >= 0 AndAlso m_tbSQLReplace.CurrentRowIndex < m_tbSQLReplace.RowCount Then
                        m_tbSQLReplace.DeleteRow(m_tbSQLReplace.CurrentRowIndex)
                        ' After a delete the table is re-serialized so the SQLReplace property no
                        ' longer holds the removed pair.
                        SetSQLReplaceString()
                        If Host IsNot Nothing Then
                            CType(Host("TGSQLReplace"), TreeGrid).RefreshData()
                        End If
                    End If
                Case "AddContainerRole"
                    ' The dialog item returns its result through the Role, Access, SQLStatement
                    ' and Button properties, and only an OK button adds a row.
                    Dim SecurityItem As BusinessObjects.BusinessItem = CreateItem("b08ac43c-ceb8-4aa6-993d-f930fdd48679", False)
                    SecurityItem.ShowDialog()
                    If CInt(SecurityItem.Properties("Button").Value) = Forms.Buttons.OK Then
                        m_tbContainerSecurity.Rows.Add(1)
                        ' Rows.Add appended at the end, so RowCount - 1 is the new row. With two
                        ' rows already present, the new row is index 2.
                        m_tbContainerSecurity.SetValue(m_tbContainerSecurity.RowCount - 1, "Role_Guid", SecurityItem.Properties("Role").Value)
                        m_tbContainerSecurity.SetValue(m_tbContainerSecurity.RowCount - 1, "Access", SecurityItem.Properties("Access").Value)
                        m_tbContainerSecurity.SetValue(m_tbContainerSecurity.RowCount - 1, "SQLStatement", SecurityItem.Properties("SQLStatement").Value)
                        If Host IsNot Nothing Then
                            CType(Host("TGContainerRoles"), TreeGrid).RefreshData()
                        End If
                        ' The form's selected control must be a Container for this cast to
                        ' succeed.
                        CType(Forms.FormHost.SelectedControl, Forms.Container).SetSecurityTable(m_tbContainerSecurity)
                    End If
                    SecurityItem.Close()
                Case "RemoveContainerRole"
                    If m_tbContainerSecurity.CurrentRowIndex >= 0 AndAlso m_tbContainerSecurity.CurrentRowIndex < m_tbContainerSecurity.RowCount Then
                        m_tbContainerSecurity.DeleteRow(m_tbContainerSecurity.CurrentRowIndex)
                        If Host IsNot Nothing Then
                            CType(Host("TGContainerRoles"), TreeGrid).RefreshData()
                        End If
                        CType(Forms.FormHost.SelectedControl, Forms.Container).SetSecurityTable(m_tbContainerSecurity)
                    End If
                Case "OpenContainerRoleWizard"
                    ' The wizard receives the role table through FillList and works on it
                    ' directly, so after OK the grid only needs a refresh. The table is pushed to
                    ' the container whether or not OK was pressed.
                    Dim SecurityItem As BusinessObjects.BusinessItem = CreateItem("10aec232-7de8-43b2-86ee-ac5aa57280b8", False)
                    CType(SecurityItem, BusinessObjects.EditSecuritySettingWizard).FillList(m_tbContainerSecurity)
                    SecurityItem.ShowDialog()
                    If CInt(SecurityItem.Properties("Button").Value) = Forms.Buttons.OK Then
                        CType(Host("TGContainerRoles"), TreeGrid).RefreshData()
                    End If
                    CType(Forms.FormHost.SelectedControl, Forms.Container).SetSecurityTable(m_tbContainerSecurity)
                    SecurityItem.Close()
                ' Same flow as AddContainerRole, but on the active-page table and pushed through
                ' SetActivePageSecurityTable.
                Case "AddActivePageRole"
                    Dim SecurityItem As BusinessObjects.BusinessItem = CreateItem("b08ac43c-ceb8-4aa6-993d-f930fdd48679", False)
                    SecurityItem.ShowDialog()
                    If CInt(SecurityItem.Properties("Button").Value) = Forms.Buttons.OK Then
                        m_tbActivePageSecurity.Rows.Add(1)
                        m_tbActivePageSecurity.SetValue(m_tbActivePageSecurity.RowCount - 1, "Role_Guid", SecurityItem.Properties("Role").Value)
                        m_tbActivePageSecurity.SetValue(m_tbActivePageSecurity.RowCount - 1, "Access", SecurityItem.Properties("Access").Value)
                        m_tbActivePageSecurity.SetValue(m_tbActivePageSecurity.RowCount - 1, "SQLStatement", SecurityItem.Properties("SQLStatement").Value)
                        If Host IsNot Nothing Then
                            CType(Host("TGActivePageRoles"), TreeGrid).RefreshData()
                        End If
                        CType(Forms.FormHost.SelectedControl, Forms.Container).SetActivePageSecurityTable(m_tbActivePageSecurity)
                    End If
                    SecurityItem.Close()
                Case "RemoveActivePageRole"
                    If m_tbActivePageSecurity.CurrentRowIndex >= 0 AndAlso m_tbActivePageSecurity.CurrentRowIndex < m_tbActivePageSecurity.RowCount Then
                        m_tbActivePageSecurity.DeleteRow(m_tbActivePageSecurity.CurrentRowIndex)
                        If Host IsNot Nothing Then
                            CType(Host("TGActivePageRoles"), TreeGrid).RefreshData()
                        End If
                        CType(Forms.FormHost.SelectedControl, Forms.Container).SetActivePageSecurityTable(m_tbActivePageSecurity)
                    End If
                Case "OpenActivePageRoleWizard"
                    Dim SecurityItem As BusinessObjects.BusinessItem = CreateItem("10aec232-7de8-43b2-86ee-ac5aa57280b8", False)
                    CType(SecurityItem, BusinessObjects.EditSecuritySettingWizard).FillList(m_tbActivePageSecurity)
                    SecurityItem.ShowDialog()
                    If CInt(SecurityItem.Properties("Button").Value) = Forms.Buttons.OK Then
                        CType(Host("TGActivePageRoles"), TreeGrid).RefreshData()
                    End If
                    CType(Forms.FormHost.SelectedControl, Forms.Container).SetActivePageSecurityTable(m_tbActivePageSecurity)
                    SecurityItem.Close()
            End Select

        End Sub

        ''' <summary>
        ''' A double-click on a role row with a valid current index opens the same role dialog
        ''' pre-filled from the table. On OK the three values are written back to CurrentRowIndex
        ''' and the grid is refreshed, and the table is pushed to the selected Container in either
        ''' case.
        ''' </summary>
        Protected Overrides Sub OnControlEvent(ByVal sender As Forms.Control, ByVal e As Forms.ControlEventArg)
            Select Case sender.Name
                Case "TGContainerRoles"
                    If TypeOf (e) Is TreeGrid.DoubleClickRow AndAlso m_tbContainerSecurity.CurrentRowIndex >= 0 AndAlso m_tbContainerSecurity.CurrentRowIndex < m_tbContainerSecurity.RowCount Then
                        Dim SecurityItem As BusinessObjects.BusinessItem = CreateItem("b08ac43c-ceb8-4aa6-993d-f930fdd48679", False)
                        SecurityItem.Properties("Role").Value = m_tbContainerSecurity.GetValue("Role_Guid")
                        ' Access is converted with CInt before it is put into the dialog's Access
                        ' property.
                        SecurityItem.Properties("Access").Value = CInt(m_tbContainerSecurity.GetValue("Access"))
                        SecurityItem.Properties("SQLStatement").Value = m_tbContainerSecurity.GetValue("SQLStatement")
                        SecurityItem.ShowDialog()

                        If CInt(SecurityItem.Properties("Button").Value) = Forms.Buttons.OK Then
                            m_tbContainerSecurity.SetValue(m_tbContainerSecurity.CurrentRowIndex, "Role_Guid", SecurityItem.Properties("Role").Value)
                            m_tbContainerSecurity.SetValue(m_tbContainerSecurity.CurrentRowIndex, "Access", SecurityItem.Properties("Access").Value)
                            m_tbContainerSecurity.SetValue(m_tbContainerSecurity.CurrentRowIndex, "SQLStatement", SecurityItem.Properties("SQLStatement").Value)
                            CType(sender, TreeGrid).RefreshData()
                        End If
                        CType(Forms.FormHost.SelectedControl, Forms.Container).SetSecurityTable(m_tbContainerSecurity)
                        SecurityItem.Close()
                    End If
                ' Mirrors the TGContainerRoles case for the active-page role table.
                Case "TGActivePageRoles"
                    If TypeOf (e) Is TreeGrid.DoubleClickRow AndAlso m_tbActivePageSecurity.CurrentRowIndex >= 0 AndAlso m_tbActivePageSecurity.CurrentRowIndex < m_tbActivePageSecurity.RowCount Then
                        Dim SecurityItem As BusinessObjects.BusinessItem = CreateItem("b08ac43c-ceb8-4aa6-993d-f930fdd48679", False)
                        SecurityItem.Properties("Role").Value = m_tbActivePageSecurity.GetValue("Role_Guid")
                        SecurityItem.Properties("Access").Value = CInt(m_tbActivePageSecurity.GetValue("Access"))
                        SecurityItem.Properties("SQLStatement").Value = m_tbActivePageSecurity.GetValue("SQLStatement")
                        SecurityItem.ShowDialog()

                        If CInt(SecurityItem.Properties("Button").Value) = Forms.Buttons.OK Then
                            m_tbActivePageSecurity.SetValue(m_tbActivePageSecurity.CurrentRowIndex, "Role_Guid", SecurityItem.Properties("Role").Value)
                            m_tbActivePageSecurity.SetValue(m_tbActivePageSecurity.CurrentRowIndex, "Access", SecurityItem.Properties("Access").Value)
                            m_tbActivePageSecurity.SetValue(m_tbActivePageSecurity.CurrentRowIndex, "SQLStatement", SecurityItem.Properties("SQLStatement").Value)
                            CType(sender, TreeGrid).RefreshData()
                        End If
                        CType(Forms.FormHost.SelectedControl, Forms.Container).SetActivePageSecurityTable(m_tbActivePageSecurity)
                        SecurityItem.Close()
                    End If
            End Select
        End Sub
        ''' <summary>
        ''' Replaces the container role table and rebinds TGContainerRoles to it in one step. Host
        ''' must already be set, because the grid is looked up without a check.
        ''' </summary>
        Friend Sub SetSecurityTable(ByVal tb As Table)
            m_tbContainerSecurity = tb
            CType(Host("TGContainerRoles"), TreeGrid).InnerTable = m_tbContainerSecurity

        End Sub
        ''' <summary>
        ''' Active-page counterpart of SetSecurityTable, with the same requirement that Host is set.
        ''' </summary>
        Friend Sub SetActivePageSecurityTable(ByVal tb As Table)
            m_tbActivePageSecurity = tb
            CType(Host("TGActivePageRoles"), TreeGrid).InnerTable = m_tbActivePageSecurity
        End Sub
        ''' <summary>
        ''' Rebuilds the From/To table from the SQLReplace string and binds it to TGSQLReplace. With
        ''' no Host it does nothing, which is why OnLayoutComplete calls it again.
        ''' </summary>
        Private Sub SetSQLReplaceTable()
            If Host IsNot Nothing Then
                Dim tb As New Table
                tb.Columns.Add("From", BW2Global.DataTypeEnum.tString)
                tb.Columns.Add("To", BW2Global.DataTypeEnum.tString)

                ' Pairs are separated by "[{;}]" and the two halves of a pair by "[{,}]". For
                ' example, "a[{,}]b[{;}]c[{,}]d" gives rows (a,b) and (c,d).
                Dim ReplaceArray() As String = Split(CStr(Properties("SQLReplace").Value), "[{;}]")

                Dim r As Integer
                For r = 0 To ReplaceArray.GetUpperBound(0)
                    Dim Item() As String = Split(ReplaceArray(r), "[{,}]")
                    ' Only pieces that split into exactly two parts become rows. "x" or
                    ' "a[{,}]b[{,}]c" is skipped, and that entry is lost at the next write-back.
                    If Item.Length = 2 Then
                        tb.Rows.Add(1)
                        tb.SetValue(tb.RowCount - 1, "From", Item(0))
                        tb.SetValue(tb.RowCount - 1, "To", Item(1))
                    End If
                Next
                ' Turning on value-change notification lets cell edits raise Changed, which
                ' reaches m_tbSQLReplace_Changed and re-serializes the table.
                tb.RaiseValueChanged = True
                m_tbSQLReplace = tb
                CType(Host("TGSQLReplace"), TreeGrid).InnerTable = m_tbSQLReplace
            End If
        End Sub
        ''' <summary>
        ''' Serializes the table back into SQLReplace, the inverse of SetSQLReplaceTable. Non-blank
        ''' rows are packed to the front of Item, and the array is then trimmed to Count.
        ''' </summary>
        Private Sub SetSQLReplaceString()
            Dim i As Integer
            Dim Item(m_tbSQLReplace.RowCount - 1) As String
            Dim Count As Integer
            For i = 0 To m_tbSQLReplace.RowCount - 1
                ' A row is kept if either side is non-empty. The rows (a,b), (empty,empty) and
                ' (c,empty) become "a[{,}]b[{;}]c[{,}]".
                If CStr(m_tbSQLReplace.GetValue(i, "From")) <> "" OrElse CStr(m_tbSQLReplace.GetValue(i, "To")) <> "" Then
                    Item(Count) = CStr(m_tbSQLReplace.GetValue(i, "From")) & "[{,}]" & CStr(m_tbSQLReplace.GetValue(i, "To"))
                    Count += 1
                End If
            Next
            ' With Count at 0 this resizes Item to an empty array, so the property becomes an
            ' empty string.
            ReDim Preserve Item(Count - 1)
            ' The flag is set around the property write so OnPropertyChanged does not call
            ' SetSQLReplaceTable and replace the table the user is editing.
            m_Fill = True
            Properties("SQLReplace").Value = Join(Item, "[{;}]")
            m_Fill = False
        End Sub


        ''' <summary>
        ''' Any cell edit in the bound SQL replace table immediately rewrites the SQLReplace
        ''' property.
        ''' </summary>
        Private Sub m_tbSQLReplace_Changed(ByVal RowIndex As Integer, ByVal ColIndex As Integer) Handles m_tbSQLReplace.Changed
            SetSQLReplaceString()
        End Sub
    End Class
End Namespace
