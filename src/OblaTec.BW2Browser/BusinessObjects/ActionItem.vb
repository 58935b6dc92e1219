' Edits one action row of a caller-supplied Table. The Table setter copies the row's cells and
' serialized sub-tables into the item's Properties and into three helper tables, the hosted form
' edits them, and OnClose writes everything back into the same row. OnClose does this only after
' OK or SaveAndClose has passed Validate and set Button to 1. The action Type decides which
' sub-table is saved and which inputs CheckType shows: target defaults live in m_tbDefaults,
' values for the parent's own properties in m_tbPropertyValues, and role rules in m_tbSecurity,
' each stored back as bytes in its own column. Changing CreateGUID rebuilds the defaults list from
' configuration and carries over values whose object and property name still match, while the
' Method choices come from reflection over the parent's runtime type.
Option Strict Off
Option Explicit On

Imports OblaTec.BW2Global
Imports OblaTec.BW2Global.Collections
Imports OblaTec.BW2Global.Extensions
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Controls.Design
Imports OblaTec.BW2Browser.Infos.ActionInfo

Namespace BusinessObjects
    ''' <summary>
    ''' The edited row is always m_tb.CurrentRowIndex in OnClose, and Validate scans m_tb, so Table
    ''' must be assigned before OK or SaveAndClose can succeed.
    ''' </summary>
    Friend Class ActionItem
        Inherits BusinessItem

        'Attributes
        Private m_tb As Table
        ''' <summary>
        ''' Default values for the item a CreateItem action creates; the instance is replaced
        ''' whenever CreateGUID changes, so any grid bound to it must be rebound afterwards (see
        ''' OnPropertyChanged).
        ''' </summary>
        Private m_tbDefaults As New Table
        ''' <summary>
        ''' Role rules; its columns come from EditControlMethods.AddSecurityFields in OnCreate
        ''' unless the Table setter replaces it with a table deserialized from the Roles cell.
        ''' </summary>
        Private m_tbSecurity As New Table
        ''' <summary>
        ''' Declared WithEvents so m_tbPropertyValues_Changed can clear Value whenever Null is
        ''' ticked; the handler follows the field when OnCreate assigns a new table to it.
        ''' </summary>
        Private WithEvents m_tbPropertyValues As New Table

        ''' <summary>
        ''' Toolbar cell indexes returned by AddCell in OnLayout, used to put each grid's menu
        ''' entries into that grid's own toolbar cell.
        ''' </summary>
        Private m_Security_TBC As Integer
        Private m_Defaults_TBC As Integer

        Public Sub New()
        End Sub

        'Item initilization
        Protected Overrides Sub OnCreate()
            ' Declares every property and its choice list before any row is loaded; the Table
            ' setter, OnClose and CheckType address these properties by name, so a name dropped
            ' here fails there. Any exception is rethrown as BW2Exception carrying the original
            ' message and stack trace.
            Try
                Dim Types As ListItems
                With Properties
                    .Add("Key", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
                    .Add("CaptionKey", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctCaptionKey)
                    .Add("ToolTipTextKey", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctCaptionKey)
                    .Add("ActionTextKey", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctCaptionKey)
                    .Add("PictureID", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctPictureName)

                    .Add("Type", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
                    ' Each entry pairs a numeric type code with the caption key "ActionType_" plus
                    ' that code; the code is what the Type cell stores and what is later converted
                    ' to ActionType.
                    Types = New ListItems(True)
                    Types.Add(1L, "ActionType_" & 1L, "new")
                    Types.Add(2L, "ActionType_" & 2L, "methodcall")
                    Types.Add(4L, "ActionType_" & 4L, "properties")
                    Types.Add(6L, "ActionType_" & 6L, "phone")
                    Types.Add(7L, "ActionType_" & 7L, "mail")
                    Types.Add(9L, "ActionType_" & 9L, "phone")
                    Types.Add(3L, "ActionType_" & 3L, "addattachment")
                    Types.Add(5L, "ActionType_" & 5L, "ActionType_Structure")
                    Types.Add(8L, "ActionType_" & 8L, "separator")
                    .Item("Type").ListItems = Types


                    .Add("Method", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
                    ' Filled by reflection in GetTypeMethods; the list key, and therefore the
                    ' stored Method value, is the bare method name.
                    .Item("Method").ListItems = GetTypeMethods()

                    .Add("CreateGUID", BusinessProperty.BusinessPropertyDataTypeEnum.tGUID, "7bab845a-7270-4a6e-8b33-0b16bb2a8482", "", 0)

                    .Add("Button", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)

                    .Add("ShowInToolbar", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
                    ' ShowInToolbar choices 0, 1 and 2 carry the caption keys No, Yes and
                    ' YesWithCaption.
                    Dim nl As New ListItems(True)
                    nl.Add(0L, "No")
                    nl.Add(1L, "Yes")
                    nl.Add(2L, "YesWithCaption")
                    .Item("ShowInToolbar").ListItems = nl
                    ' A new action starts hidden from the toolbar unless CheckType forces it on
                    ' for the attachment type.
                    .Item("ShowInToolbar").Value = 0

                    .Add("RibbonProperties", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)

                    .Add("ControlActionAvailability", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
                    ' These entries get captions already resolved through GetCaptionByKey, unlike
                    ' the Type list, which passes caption keys.
                    Dim ActionsList As New ListItems(True)
                    ActionsList.Add(New ListItem(0, GetCaptionByKey("ControlActionAvailability_0"), ActionsList))
                    ActionsList.Add(New ListItem(Infos.ActionInfo.ControlActionAvailability.SingleSelect, GetCaptionByKey("ControlActionAvailability_" & Infos.ActionInfo.ControlActionAvailability.SingleSelect), ActionsList))
                    ActionsList.Add(New ListItem(Infos.ActionInfo.ControlActionAvailability.MultipleSelect, GetCaptionByKey("ControlActionAvailability_" & Infos.ActionInfo.ControlActionAvailability.MultipleSelect), ActionsList))
                    .Item("ControlActionAvailability").ListItems = ActionsList
                    .Item("ControlActionAvailability").Value = CInt(Infos.ActionInfo.ControlActionAvailability.MultipleSelect)

                    .Add("ControlActionAvailabilityInRibbon", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
                    ' This second property carries the ribbon and context-menu bits of the same
                    ' stored ControlActionAvailability cell; the Table setter splits the cell with
                    ' masks 3 and 12 and OnClose ORs the two values back together.
                    Dim ActionsListRibbon As New ListItems(True)
                    ActionsListRibbon.Add(New ListItem(Infos.ActionInfo.ControlActionAvailability.ContextMenu, GetCaptionByKey("ControlActionAvailability_" & Infos.ActionInfo.ControlActionAvailability.ContextMenu), ActionsListRibbon))
                    ActionsListRibbon.Add(New ListItem(Infos.ActionInfo.ControlActionAvailability.Ribbon, GetCaptionByKey("ControlActionAvailability_" & Infos.ActionInfo.ControlActionAvailability.Ribbon), ActionsListRibbon))
                    ActionsListRibbon.Add(New ListItem(Infos.ActionInfo.ControlActionAvailability.Ribbon Or Infos.ActionInfo.ControlActionAvailability.ContextMenu, GetCaptionByKey("ControlActionAvailability_" & (Infos.ActionInfo.ControlActionAvailability.Ribbon Or Infos.ActionInfo.ControlActionAvailability.ContextMenu)), ActionsListRibbon))
                    .Item("ControlActionAvailabilityInRibbon").ListItems = ActionsListRibbon
                    ' Defaults to the combined Ribbon Or ContextMenu value, the third choice in
                    ' the list.
                    .Item("ControlActionAvailabilityInRibbon").Value = CInt(Infos.ActionInfo.ControlActionAvailability.Ribbon Or Infos.ActionInfo.ControlActionAvailability.ContextMenu)

                    .Add("GroupStructureType", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
                    Dim GroupStructureTypeList As New ListItems(True)
                    ' AddEnum fills the choices from the enum, prefixing each caption key with
                    ' GroupStructureType_.
                    GroupStructureTypeList.AddEnum(New GroupStructureType, "GroupStructureType_")
                    .Item("GroupStructureType").ListItems = GroupStructureTypeList
                    .Item("GroupStructureType").Value = 3L

                    .Add("ItemOpenStyle", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
                    Dim OpenStyleList As New ListItems(True)
                    OpenStyleList.AddEnum(New OpenStyle, "OpenStyle_")
                    .Item("ItemOpenStyle").ListItems = OpenStyleList
                    .Item("ItemOpenStyle").Value = 0L

                    .Add("CustomString", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)

                    .Add("SecurityEnabled", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)

                    .Add("SQLRestriction", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
                    .Add("RestrictionStyle", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)

                    ' RestrictionStyle choices are keyed 0 and 1 with caption keys only.
                    Dim RestrictionStyle As New ListItems(True)
                    RestrictionStyle.Add(0L, "ActionRestrictionStyle_0", "")
                    RestrictionStyle.Add(1L, "ActionRestrictionStyle_1", "")
                    .Item("RestrictionStyle").ListItems = RestrictionStyle
                End With

                ' Menu entries placed on the grid toolbars in OnLayout and dispatched by key in
                ' OnMenuItemClickInternal.
                With Menus
                    .Add("EditDefault", "EditDefault", "Edit", "TTTEditDefault")
                    .Add("AddActionRole", "AddRole", "New", "TTTAddActionRole")
                    .Add("RemoveActionRole", "RemoveRole", "Delete", "TTTRemoveActionRole")
                    .Add("OpenActionRoleWizard", "OpenRoleWizard", "Wizard", "TTTOpenSecuritySettingWizard")
                End With

                ' Gives the security table its columns up front, so a row without stored roles
                ' still yields a usable table for the grid and the role dialogs.
                EditControlMethods.AddSecurityFields(m_tbSecurity)
                ' Built from the parent's property list at creation; the Table setter later only
                ' fills Value and Null into rows that already exist here.
                m_tbPropertyValues = GetPropertyValuesTable()
                ' Required for the Changed event that keeps Value empty on rows marked Null.
                m_tbPropertyValues.RaiseValueChanged = True
            Catch Ex As Exception
                Throw New BW2Exception(Ex.Message & Environment.NewLine & Ex.StackTrace, Ex)
            End Try

        End Sub
        ''' <summary>
        ''' Writes the edited state back into m_tb's current row only when Button is 1; with any
        ''' other Button value the row stays as it was. Columns a table may lack are added on demand
        ''' before being written.
        ''' </summary>
        Protected Overrides Sub OnClose(ByRef cancel As Boolean)
            ' Button becomes 1 only through ButtonOK or SaveAndClose after Validate has passed.
            If CType(Properties("Button").Value, Integer) = 1 Then
                'The information may have changed
                m_tb.SetValue(m_tb.CurrentRowIndex, "Key", Properties("Key").Value)
                m_tb.SetValue(m_tb.CurrentRowIndex, "CaptionKey", Properties("CaptionKey").Value)
                m_tb.SetValue(m_tb.CurrentRowIndex, "ToolTipTextKey", Properties("ToolTipTextKey").Value)
                m_tb.SetValue(m_tb.CurrentRowIndex, "ActionTextKey", Properties("ActionTextKey").Value)
                m_tb.SetValue(m_tb.CurrentRowIndex, "PictureID", Properties("PictureID").Value)

                m_tb.SetValue(m_tb.CurrentRowIndex, "Type", CType(Properties("Type").Value, Integer))
                m_tb.SetValue(m_tb.CurrentRowIndex, "ShowInToolbar", CType(Properties("ShowInToolbar").Value, Integer))

                m_tb.SetValue(m_tb.CurrentRowIndex, "RibbonProperties", CType(Properties("RibbonProperties").Value, String))

                m_tb.SetValue(m_tb.CurrentRowIndex, "SQLRestriction", CType(Properties("SQLRestriction").Value, String))
                m_tb.SetValue(m_tb.CurrentRowIndex, "RestrictionStyle", CType(Properties("RestrictionStyle").Value, Integer))

                ' CByte narrows the stored Type before it is compared with the ActionType members
                ' below.
                Dim ActionType As ActionType = CByte(Properties("Type").Value)
                Dim Params As String
                ' Only CreateItem and Method actions get a Parameters string, "GUID=<id>" or
                ' "Name=<method>", which the Table setter parses back by splitting on ";" and "=";
                ' for other types Params stays Nothing and that is what is written.
                Select Case ActionType
                    Case ActionType.CreateItem
                        Params = "GUID=" & CType(Properties("CreateGUID").Value, String)
                    Case ActionType.Method
                        Params = "Name=" & CType(Properties("Method").Value, String)
                End Select
                m_tb.SetValue(m_tb.CurrentRowIndex, "Parameters", Params)
                ' Only the sub-table belonging to the current type is serialized; the other type's
                ' column keeps whatever bytes it already held.
                If ActionType = ActionType.CreateItem Then
                    Dim tmpTb As New Table
                    tmpTb.Columns.Add("BusinessObjectGuid", BW2Global.DataTypeEnum.tUniqueID)
                    tmpTb.Columns.Add("Name", BW2Global.DataTypeEnum.tString)
                    tmpTb.Columns.Add("Value", BW2Global.DataTypeEnum.tString)

                    ' Only rows with a non-empty Value are kept, so the stored table is sparse; on
                    ' reload AddOldDefaults merges it into a freshly built full list.
                    For i As Integer = 0 To m_tbDefaults.RowCount - 1
                        If CType(m_tbDefaults.GetValue(i, "Value"), String) <> "" Then
                            tmpTb.Rows.Add(1)
                            tmpTb.SetValue(tmpTb.RowCount - 1, "BusinessObjectGuid", m_tbDefaults.GetValue(i, "BusinessObjectGuid"))
                            tmpTb.SetValue(tmpTb.RowCount - 1, "Name", m_tbDefaults.GetValue(i, "Name"))
                            tmpTb.SetValue(tmpTb.RowCount - 1, "Value", m_tbDefaults.GetValue(i, "Value"))
                        End If
                    Next i
                    ' Columns(name) serves as an existence test here; the column is created on
                    ' first use so rows from tables without it can still be saved.
                    If Not m_tb.Columns("TableDefaultValues") Then
                        m_tb.Columns.Add("TableDefaultValues", BW2Global.DataTypeEnum.tByteArray)
                    End If
                    m_tb.SetValue(m_tb.CurrentRowIndex, "TableDefaultValues", tmpTb.GetBytes)
                ElseIf ActionType = ActionType.PropertyChange Then
                    Dim tmpTb As New Table
                    tmpTb.Columns.Add("Name", BW2Global.DataTypeEnum.tString)
                    tmpTb.Columns.Add("Value", BW2Global.DataTypeEnum.tString)
                    tmpTb.Columns.Add("Null", BW2Global.DataTypeEnum.tBoolean)

                    For i As Integer = 0 To m_tbPropertyValues.RowCount - 1
                        ' A row is kept if it has a value or is explicitly marked Null, so a
                        ' deliberate null survives the round trip while untouched properties are
                        ' dropped.
                        If CType(m_tbPropertyValues.GetValue(i, "Value"), String) <> "" OrElse CType(m_tbPropertyValues.GetValue(i, "Null"), Boolean) = True Then
                            tmpTb.Rows.Add(1)
                            tmpTb.SetValue(tmpTb.RowCount - 1, "Name", m_tbPropertyValues.GetValue(i, "Name"))
                            tmpTb.SetValue(tmpTb.RowCount - 1, "Value", m_tbPropertyValues.GetValue(i, "Value"))
                            tmpTb.SetValue(tmpTb.RowCount - 1, "Null", m_tbPropertyValues.GetValue(i, "Null"))
                        End If
                    Next i
                    ' The column is added only when at least one row is kept. When every row is
                    ' empty, stored bytes are overwritten with the empty table, so cleared values
                    ' stay cleared.
                    If tmpTb.RowCount > 0 OrElse m_tb.Columns("TablePropertyValues") Then
                        If Not m_tb.Columns("TablePropertyValues") Then
                            m_tb.Columns.Add("TablePropertyValues", BW2Global.DataTypeEnum.tByteArray)
                        End If
                        m_tb.SetValue(m_tb.CurrentRowIndex, "TablePropertyValues", tmpTb.GetBytes)
                    End If
                End If
                ' SecurityEnabled and Roles are written for every action type, not only for those
                ' whose security container is shown.
                If Not m_tb.Columns("SecurityEnabled") Then
                    m_tb.Columns.Add("SecurityEnabled", BW2Global.DataTypeEnum.tBoolean)
                End If
                m_tb.SetValue(m_tb.CurrentRowIndex, "SecurityEnabled", CType(Properties("SecurityEnabled").Value, Boolean))

                ' An empty security table is stored as a zero-length array, which the Table setter
                ' treats as no stored roles and skips.
                If Not m_tb.Columns("Roles") Then
                    m_tb.Columns.Add("Roles", BW2Global.DataTypeEnum.tByteArray)
                End If
                If m_tbSecurity.RowCount > 0 Then
                    m_tb.SetValue(m_tb.CurrentRowIndex, "Roles", m_tbSecurity.GetBytes)
                Else
                    m_tb.SetValue(m_tb.CurrentRowIndex, "Roles", New Byte() {})
                End If

                ' CurrentCaption is refreshed from the caption key so the owning table holds the
                ' resolved text, not just the key.
                m_tb.SetValue(m_tb.CurrentRowIndex, "CurrentCaption", GetCaptionByKey(CType(Properties("CaptionKey").Value, String)))

                ' A failure in any of these four writes is ignored; the cells written above stay
                ' written.
                Try
                    m_tb.SetValue(m_tb.CurrentRowIndex, "GroupStructureType", CType(Properties("GroupStructureType").Value, Integer))
                    m_tb.SetValue(m_tb.CurrentRowIndex, "ItemOpenStyle", CType(Properties("ItemOpenStyle").Value, Integer))
                    ' Example: ControlActionAvailability 1 and ControlActionAvailabilityInRibbon
                    ' 12 store 13, which the Table setter splits back into 13 And 3 = 1 and 13 And
                    ' 12 = 12.
                    m_tb.SetValue(m_tb.CurrentRowIndex, "ControlActionAvailability", CInt(Properties("ControlActionAvailability").Value) Or CInt(Properties("ControlActionAvailabilityInRibbon").Value))
                    m_tb.SetValue(m_tb.CurrentRowIndex, "CustomString", CType(Properties("CustomString").Value, String))

                Catch
                End Try
            End If
        End Sub
        ''' <summary>
        ''' Dispatches by control name, and every branch that acts marks the event handled.
        ''' </summary>
        Protected Overrides Sub OnControlEvent(sender As Control, e As ControlEventArg)
            Select Case sender.Name
                Case "ButtonOK"
                    ' OK sets Button only after Validate passes; on failure Validate resets Button
                    ' to 0 and the form stays open.
                    If e.Name = "Click" AndAlso Validate() Then
                        'Set the return value button
                        Properties("Button").Value = 1

                        'Close the BIO
                        Me.Hide()
                        e.Handled = True
                    End If

                ' Cancel hides without setting Button, so OnClose writes nothing back.
                Case "ButtonCancel"
                    If e.Name = "Click" Then
                        Me.Hide()
                        e.Handled = True
                    End If

                ' Double-clicking a default row opens the same editor as the EditDefault menu
                ' entry.
                Case "TGDefaults"
                    If TypeOf e Is Controls.TreeGrid.DoubleClickRow Then
                        OpenDefault()
                        e.Handled = True
                    End If

                Case "TGPropertyValues"
                    If TypeOf e Is Controls.TreeGrid.DoubleClickRow Then
                        OpenPropertyValue()
                        e.Handled = True
                    End If

                Case "TGSecurity"
                    ' The bounds check ignores a double-click when no security row is selected.
                    If TypeOf e Is Controls.TreeGrid.DoubleClickRow AndAlso m_tbSecurity.CurrentRowIndex >= 0 AndAlso m_tbSecurity.CurrentRowIndex < m_tbSecurity.RowCount Then
                        Dim tmp As BusinessItem = Nothing
                        Try
                            tmp = CreateItem("b08ac43c-ceb8-4aa6-993d-f930fdd48679", False)

                            ' The dialog is preloaded with the selected rule so the user edits it
                            ' instead of starting from an empty rule.
                            tmp.Properties("Role").Value = m_tbSecurity.GetValue("Role_Guid")
                            tmp.Properties("Access").Value = CInt(m_tbSecurity.GetValue("Access"))
                            tmp.Properties("SQLStatement").Value = m_tbSecurity.GetValue("SQLStatement")

                            ' The values are read back only after ShowDialog returns.
                            tmp.ShowDialog()
                            ' Only a confirmed dialog (Button 1) writes into the selected row; the
                            ' grid is refreshed because its table changed underneath it.
                            If CType(tmp.Properties("Button").Value, Integer) = 1 Then
                                m_tbSecurity.SetValue(m_tbSecurity.CurrentRowIndex, "Role_Guid", tmp.Properties("Role").Value)
                                m_tbSecurity.SetValue(m_tbSecurity.CurrentRowIndex, "Access", tmp.Properties("Access").Value)
                                m_tbSecurity.SetValue(m_tbSecurity.CurrentRowIndex, "SQLStatement", tmp.Properties("SQLStatement").Value)
                                CType(sender, Controls.TreeGrid).RefreshData()
                            End If
                        Finally
                            ' Finally marks the event handled and closes the dialog item even when
                            ' preloading or showing it throws.
                            e.Handled = True
                            If tmp IsNot Nothing Then
                                tmp.Close()
                                tmp = Nothing
                            End If
                        End Try
                    End If
            End Select
        End Sub
        ''' <summary>
        ''' SaveAndClose is appended after the base entries and runs the same Validate-then-hide
        ''' path as ButtonOK.
        ''' </summary>
        Protected Overrides Sub OnFillToolBar()
            MyBase.OnFillToolBar()

            With Host.ToolBar
                .Add("SaveAndClose", "SaveAndClose", "GenSaveClose", "TTTSaveAndClose", True)
            End With
        End Sub
        Protected Overrides Sub OnLayout()

            ' CheckType does nothing while Host is Nothing, so the visibility for the already
            ' loaded Type is applied here once the form exists.
            CheckType()

            ' Each grid is bound to the item's current table instance; when CreateGUID replaces
            ' m_tbDefaults later, the defaults grid has to be rebound.
            With CType(Host("TGDefaults"), Controls.TreeGrid)
                m_Defaults_TBC = .ToolBar.AddCell()
                .InnerTable = m_tbDefaults
                .ToolBar.Add(Menus("EditDefault"), , m_Defaults_TBC)
            End With

            With CType(Host("TGSecurity"), Controls.TreeGrid)
                m_Security_TBC = .ToolBar.AddCell()
                .InnerTable = m_tbSecurity
                .ToolBar.Add(Menus("AddActionRole"), , m_Security_TBC)
                .ToolBar.Add(Menus("RemoveActionRole"), , m_Security_TBC)
                .ToolBar.Add(Menus("OpenActionRoleWizard"), , m_Security_TBC)
                ' The security grid is editable only while SecurityEnabled is set;
                ' OnPropertyChanged keeps this in step.
                .Enabled = CType(Properties("SecurityEnabled").Value, Boolean)
            End With

            With CType(Host("TGPropertyValues"), Controls.TreeGrid)
                .InnerTable = m_tbPropertyValues
            End With

            ' Marking the restriction editor as SQL is skipped silently when the form has no such
            ' control.
            Try
                Host("RichTextControlActionRestriction").ContainsSQL = True
            Catch

            End Try
        End Sub
        Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
            Select Case sender.Name
                Case "Type"
                    ' A new Type re-runs CheckType to switch inputs and containers.
                    CheckType()

                Case "CreateGUID"
                    ' The previous defaults table is kept so values already entered survive a
                    ' target change where the object GUID and property name still match.
                    Dim tb As Table = m_tbDefaults
                    m_tbDefaults = GetDefaultsTable(CType(sender.Value, String))
                    If tb IsNot Nothing Then
                        AddOldDefaults(tb)
                    End If
                    ' While Host is Nothing only the table is replaced; OnLayout later binds
                    ' whichever instance is current.
                    If Host IsNot Nothing Then
                        With CType(Host("TGDefaults"), Controls.TreeGrid)
                            .InnerTable = m_tbDefaults
                            .RefreshData()
                        End With
                    End If
                    ' CheckType runs again because the group-structure input depends on whether
                    ' the new GUID names a business object group.
                    CheckType()
                Case "SecurityEnabled"
                    If Host IsNot Nothing Then
                        Host("TGSecurity").Enabled = CType(sender.Value, Boolean)
                    End If

                Case "Method"
                    ' Picking a method fills an empty CaptionKey with the method name; an existing
                    ' caption key is never overwritten.
                    If CType(Properties("CaptionKey").Value, String) = "" Then
                        Properties("CaptionKey").Value = CType(sender.Value, String)
                    End If
            End Select
        End Sub
        Protected Friend Overrides Sub OnMenuItemClickInternal(ByVal sender As MenuItem, ByVal Button As System.Windows.Forms.MouseButtons)
            Select Case sender.Key
                Case "SaveAndClose"
                    ' Same path as the OK button.
                    If Validate() Then
                        Properties("Button").Value = 1
                        Me.Hide()
                    End If

                Case "EditDefault"
                    ' The editor opens only when a default row is selected.
                    If m_tbDefaults.CurrentRowIndex >= 0 AndAlso m_tbDefaults.CurrentRowIndex < m_tbDefaults.RowCount Then
                        OpenDefault()
                    End If

                Case "AddActionRole"
                    ' The role dialog starts empty; when confirmed, one row with the chosen role,
                    ' access and SQL statement is appended to m_tbSecurity.
                    Dim tmp As BusinessItem = CreateItem("b08ac43c-ceb8-4aa6-993d-f930fdd48679", False)

                    tmp.ShowDialog()


                    If CType(tmp.Properties("Button").Value, Integer) = 1 Then
                        m_tbSecurity.Rows.Add(1)
                        m_tbSecurity.SetValue(m_tbSecurity.RowCount - 1, "Role_Guid", tmp.Properties("Role").Value)
                        m_tbSecurity.SetValue(m_tbSecurity.RowCount - 1, "Access", tmp.Properties("Access").Value)
                        m_tbSecurity.SetValue(m_tbSecurity.RowCount - 1, "SQLStatement", tmp.Properties("SQLStatement").Value)

                        If Host IsNot Nothing Then
                            DirectCast(Host("TGSecurity"), Controls.TreeGrid).RefreshData()
                        End If
                    End If
                    ' The dialog item is closed whether or not it was confirmed.
                    tmp.Close()

                Case "RemoveActionRole"
                    ' Deletes the selected rule only when the current index lies inside the table.
                    If m_tbSecurity.CurrentRowIndex >= 0 AndAlso m_tbSecurity.CurrentRowIndex < m_tbSecurity.RowCount Then
                        m_tbSecurity.DeleteRow(m_tbSecurity.CurrentRowIndex)
                        If Host IsNot Nothing Then
                            DirectCast(Host("TGSecurity"), Controls.TreeGrid).RefreshData()
                        End If
                    End If

                Case "OpenActionRoleWizard"
                    Dim tmp As BusinessItem = CreateItem("10aec232-7de8-43b2-86ee-ac5aa57280b8", False)

                    ' The wizard is handed m_tbSecurity itself; on confirmation only the grid is
                    ' refreshed, and nothing is copied back here.
                    CType(tmp, EditSecuritySettingWizard).FillList(m_tbSecurity)
                    tmp.ShowDialog()

                    If CType(tmp.Properties("Button").Value, Integer) = 1 Then
                        CType(Host("TGSecurity"), Controls.TreeGrid).RefreshData()
                    End If
                    tmp.Close()
            End Select
        End Sub
        Public Overrides Sub OnCollectIntelliSenseItems(ispc As IntelliSensePropertyCollector)
            ' The restriction editor gets its IntelliSense items from the parent business object's
            ' configuration info, looked up by Parent.ID; every other control uses the base
            ' behaviour.
            If ispc.Control.Name = "RichTextControlActionRestriction" Then
                Portal.ConfigurationInfo.BusinessObjectInfos(Parent.ID).OnCollectIntelliSenseItems(ispc)
            Else
                MyBase.OnCollectIntelliSenseItems(ispc)
            End If
        End Sub


        'Attributes methods
        Private Function GetTypeMethods() As ListItems
            ' BClass is read only when the parent is a BusinessObjectBase; otherwise it stays
            ' Nothing and the BrowserClass lookup below is skipped.
            Dim BClass As String
            If TypeOf Parent Is BusinessObjectBase Then
                BClass = CType(Parent.Properties("BrowserClass").Value, String)
            End If

            Dim t As Type = Nothing
            Try
                ' Resolution order: the type registered under Parent.ID when the override cache
                ' holds a patch for it, else the BrowserClass type. Lookup exceptions are
                ' swallowed, and GetObjectType with an empty name is the last fallback.
                If Portal.OverrideCache.GetPatch(Parent.ID) <> "" Then
                    t = Application.BusinessItems.GetObjectType(Parent.ID)
                End If
                If t Is Nothing AndAlso BClass <> "" Then
                    t = Application.BusinessItems.GetObjectType(BClass)
                End If
            Catch
            End Try
            If t Is Nothing Then
                t = Application.BusinessItems.GetObjectType("")
            End If

            ' The first entry, keyed "", stands for no method and carries the BW2BrowseSelectNone
            ' caption.
            Dim li As New ListItems(False)
            li.Add("", GetCaptionByKey("BW2BrowseSelectNone"))

            Dim nm As String
            ' GetMethods without flags returns the public instance and static methods, inherited
            ' ones included.
            Dim ary() As Reflection.MethodInfo = t.GetMethods
            For i As Integer = 0 To ary.GetUpperBound(0)
                If ary(i).IsPublic Then
                    nm = ary(i).Name
                    Dim dn As String = "* "
                    ' The display prefix is "* " for methods declared on t itself and "TypeName."
                    ' for inherited ones; for example, an inherited parameterless Sub Refresh
                    ' declared on Base shows as "[Base.Refresh]".
                    If ary(i).DeclaringType IsNot t Then
                        dn = ary(i).DeclaringType.Name & "."
                    End If

                    ' Methods carrying CallableAction are listed with a leading space; other
                    ' methods qualify only if they return void and take no parameters, and are
                    ' then shown in square brackets.
                    Dim at() As Object = ary(i).GetCustomAttributes(GetType(CallableAction), True)
                    If at.Length > 0 Then
                        li.Add(nm, " " & dn & nm)
                    ElseIf String.Equals(ary(i).ReturnType.ToString, "system.void", StringComparison.InvariantCultureIgnoreCase) AndAlso ary(i).GetParameters.Length = 0 Then
                        Select Case nm.ToLower(System.Globalization.CultureInfo.InvariantCulture)
                            ' Close, Hide, Show and ShowDialog, compared case-insensitively, are
                            ' left out even though they match the void, parameterless rule.
                            Case "close", "hide", "show", "showdialog"

                            Case Else
                                li.Add(nm, "[" & dn & nm & "]")
                        End Select
                    End If
                End If
            Next i

            ' Second pass: static methods of any visibility, including static members of base
            ' types through FlattenHierarchy.
            ary = t.GetMethods(Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.FlattenHierarchy)
            For i As Integer = 0 To ary.GetUpperBound(0)
                ' Only static methods taking exactly one ActionCallerInfo qualify; a same-named
                ' entry from the first pass is removed so this form replaces it.
                If ary(i).IsStatic AndAlso ary(i).GetParameters.Length = 1 AndAlso ary(i).GetParameters(0).ParameterType Is GetType(ActionCallerInfo) Then
                    nm = ary(i).Name
                    If li.KeyExists(nm) Then
                        li.Remove(nm)
                    End If

                    Dim dn As String = "* "
                    Dim st As String = ""
                    If ary(i).DeclaringType IsNot t Then
                        dn = ary(i).DeclaringType.Name & "."
                    End If
                    If ary(i).IsStatic Then
                        ' The " (~)" suffix marks these entries; for example, a static
                        ' DoIt(ActionCallerInfo) with CallableAction declared on t appears as " *
                        ' DoIt (~)".
                        st = " (~)"
                    End If

                    Dim at() As Object = ary(i).GetCustomAttributes(GetType(CallableAction), True)
                    If at.Length > 0 Then
                        li.Add(nm, " " & dn & nm & st)
                    ElseIf String.Equals(ary(i).ReturnType.ToString, "system.void", StringComparison.InvariantCultureIgnoreCase) Then
                        li.Add(nm, "[" & dn & nm & "]" & st)
                    End If
                End If
            Next i
            li.Sort()

            Return li
        End Function

        'Tables to manage the item
        Public Property Table() As Table
            Get
                Return m_tb
            End Get
            Set(tb As Table)
                ' Setting the table loads its row into Properties and rebuilds the helper tables;
                ' the caller owns the table, and OnClose later writes into it.
                m_tb = tb
                'Parameters of the action
                Properties("Key").Value = m_tb.GetValue("Key")
                ' Caption-related columns are added when missing, so the reads here and the writes
                ' in OnClose find them.
                If Not m_tb.Columns("CaptionKey") Then
                    m_tb.Columns.Add("CaptionKey", BW2Global.DataTypeEnum.tString)
                End If
                Properties("CaptionKey").Value = m_tb.GetValue("CaptionKey")
                If Not m_tb.Columns("ToolTipTextKey") Then
                    m_tb.Columns.Add("ToolTipTextKey", BW2Global.DataTypeEnum.tString)
                End If
                Properties("ToolTipTextKey").Value = m_tb.GetValue("ToolTipTextKey")
                If Not m_tb.Columns("ActionTextKey") Then
                    m_tb.Columns.Add("ActionTextKey", BW2Global.DataTypeEnum.tString)
                End If
                Properties("ActionTextKey").Value = m_tb.GetValue("ActionTextKey")
                Properties("PictureID").Value = m_tb.GetValue("PictureID")

                ' A stored Type of 0 is loaded as type 1; any other value is taken as is.
                If CType(m_tb.GetValue("Type"), Integer) = 0 Then
                    Properties("Type").Value = 1L
                Else
                    Properties("Type").Value = CType(m_tb.GetValue("Type"), Int64)
                End If
                Properties("SecurityEnabled").Value = m_tb.GetValue("SecurityEnabled")

                'Security settings
                Dim tmp() As Byte
                ' Roles is deserialized only when the cell holds a non-empty byte array; otherwise
                ' m_tbSecurity keeps the columns given in OnCreate.
                If m_tb.GetValue("Roles") IsNot Nothing Then
                    tmp = CType(m_tb.GetValue("Roles"), Byte())

                    If tmp.Length > 0 Then
                        m_tbSecurity = New Table
                        m_tbSecurity.SetBytes(tmp)
                        Try
                            ' A TranslatedRole_Guid2 column found in stored roles is dropped on
                            ' load, and errors while doing so are ignored.
                            If m_tbSecurity.Columns("TranslatedRole_Guid2") Then
                                m_tbSecurity.Columns.Delete(m_tbSecurity.Columns.Column("TranslatedRole_Guid2"))
                            End If
                        Catch

                        End Try

                    End If
                End If


                Properties("ShowInToolbar").Value = CType(m_tb.GetValue("ShowInToolbar"), Int64)
                Properties("RibbonProperties").Value = CType(m_tb.GetValue("RibbonProperties"), String)

                'Restriction
                Properties("SQLRestriction").Value = CType(m_tb.GetValue("SQLRestriction"), String)
                Properties("RestrictionStyle").Value = CType(m_tb.GetValue("RestrictionStyle"), Int64)

                'Specialized parameters
                Dim parameterParts() As String = Split(CType(m_tb.GetValue("Parameters"), String), ";")
                Dim nameValue() As String

                ' Type is read back from Properties, so a stored 0 has already become 1 here.
                Dim ActionType As ActionType = CByte(Properties("Type").Value)
                Select Case ActionType
                    Case ActionType.CreateItem
                        '1. Defaults values
                        Dim tmpVal() As Byte
                        ' A failing read of TableDefaultValues is treated like an empty cell.
                        Try
                            tmpVal = CType(m_tb.GetValue("TableDefaultValues"), Byte())
                        Catch ex As Exception
                            tmpVal = New Byte() {}
                        End Try
                        ' Stored bytes are loaded into the existing m_tbDefaults; without them a
                        ' fresh three-column table is created.
                        If tmpVal IsNot Nothing AndAlso tmpVal.Length > 0 Then
                            m_tbDefaults.SetBytes(tmpVal)
                        Else
                            'Define the table
                            m_tbDefaults = New Table
                            With m_tbDefaults
                                .Columns.Add("BusinessObjectGuid", BW2Global.DataTypeEnum.tUniqueID)
                                .Columns.Add("Name", BW2Global.DataTypeEnum.tString)
                                .Columns.Add("Value", BW2Global.DataTypeEnum.tString)
                            End With
                        End If
                        '2. Parameters
                        For i As Integer = 0 To parameterParts.GetUpperBound(0)
                            ' CreateGUID is set after the defaults are loaded: when this raises
                            ' OnPropertyChanged, the loaded table goes to AddOldDefaults and its
                            ' values are merged into the full list for that target.
                            nameValue = Split(parameterParts(i), "=")
                            ' Parameter names are trimmed and compared case-insensitively, so "
                            ' guid=..." matches as well.
                            If String.Equals(nameValue(0).Trim, "GUID", StringComparison.InvariantCultureIgnoreCase) Then
                                Properties("CreateGUID").Value = nameValue(1)
                            End If
                        Next i

                    Case ActionType.Method
                        '1. Parameters
                        For i As Integer = 0 To parameterParts.GetUpperBound(0)
                            nameValue = Split(parameterParts(i), "=")
                            If String.Equals(nameValue(0).Trim, "name", StringComparison.InvariantCultureIgnoreCase) Then
                                Properties("Method").Value = nameValue(1)
                            End If
                        Next i
                    Case ActionType.PropertyChange
                        '1. Property values
                        Dim tmpVal() As Byte
                        Try
                            ' A failing read of TablePropertyValues is treated like an empty cell.
                            tmpVal = CType(m_tb.GetValue("TablePropertyValues"), Byte())
                        Catch ex As Exception
                            tmpVal = New Byte() {}
                        End Try
                        ' tmpValues stays without columns when nothing is stored, so the column
                        ' check below skips the merge.
                        Dim tmpValues As New Table
                        If tmpVal IsNot Nothing AndAlso tmpVal.Length > 0 Then
                            tmpValues.SetBytes(tmpVal)
                        End If

                        ' Stored values are merged into the parent-derived rows by
                        ' case-insensitive name; stored names the parent no longer has are
                        ' dropped, and the first matching stored row wins.
                        If tmpValues.Columns("Value") AndAlso tmpValues.Columns("Null") AndAlso tmpValues.Columns("Name") Then
                            For i1 As Integer = 0 To m_tbPropertyValues.RowCount - 1
                                For i2 As Integer = 0 To tmpValues.RowCount - 1
                                    If String.Equals(tmpValues.GetValueAsString(i2, "Name"), m_tbPropertyValues.GetValueAsString(i1, "Name"), StringComparison.InvariantCultureIgnoreCase) Then
                                        ' Null is written before Value because the Changed handler
                                        ' clears Value whenever Null becomes true; the reverse
                                        ' order would wipe the stored value.
                                        m_tbPropertyValues.SetValue(i1, "Null", tmpValues.GetValue(i2, "Null"))
                                        m_tbPropertyValues.SetValue(i1, "Value", tmpValues.GetValue(i2, "Value"))
                                        Exit For
                                    End If
                                Next i2
                            Next i1
                        End If

                End Select
                ' CheckType runs before GroupStructureType is loaded, so its reset to Inline for
                ' types without a structure choice cannot overwrite the stored value during
                ' loading.
                CheckType()

                ' Any failure in this block is ignored, and properties not yet assigned keep their
                ' OnCreate defaults.
                Try
                    Properties("GroupStructureType").Value = CType(m_tb.GetValue("GroupStructureType"), Int64)
                    Properties("ItemOpenStyle").Value = CType(m_tb.GetValue("ItemOpenStyle"), Int64)
                    ' Bits 1 and 2 (mask 3) feed ControlActionAvailability and bits 4 and 8 (mask
                    ' 12) feed the ribbon property; for example, a stored 6 loads as 2 and 4.
                    Properties("ControlActionAvailability").Value = CInt(m_tb.GetValue("ControlActionAvailability")) And 3
                    Properties("ControlActionAvailabilityInRibbon").Value = CInt(m_tb.GetValue("ControlActionAvailability")) And 12

                    Properties("CustomString").Value = CType(m_tb.GetValue("CustomString"), String)
                Catch

                End Try
            End Set

        End Property

        ''' <summary>
        ''' Opens the default-value editor on m_tbDefaults with the parent's GUID; after the dialog
        ''' only the grid is refreshed, and nothing is read back here.
        ''' </summary>
        Private Sub OpenDefault()
            Dim tmp As BusinessItem = Nothing
            Try
                tmp = CreateItem("ae8f924f-210b-4f9d-93a0-6ab03a172df6", False)
            Catch
                Try
                    tmp.Close()
                Catch

                End Try
            End Try
            If tmp IsNot Nothing Then
                ' The created item must be an EditDefaultValueItem, because CType throws for any
                ' other type.
                CType(tmp, EditDefaultValueItem).Table = m_tbDefaults
                CType(tmp, EditDefaultValueItem).ParentObjectGUID = Parent.GUID
                tmp.ShowDialog()
                If Host IsNot Nothing Then
                    Host("TGDefaults").Refresh()
                End If
            End If
        End Sub
        ''' <summary>
        ''' Uses the same editor type as OpenDefault but on m_tbPropertyValues, with ParentPrefix
        ''' empty and ParentGroup "This".
        ''' </summary>
        Private Sub OpenPropertyValue()
            Dim tmp As BusinessItem = Nothing
            Try
                tmp = CreateItem("ae8f924f-210b-4f9d-93a0-6ab03a172df6", False)
            Catch
                Try
                    tmp.Close()
                Catch

                End Try
            End Try
            If tmp IsNot Nothing Then
                CType(tmp, EditDefaultValueItem).Table = m_tbPropertyValues
                CType(tmp, EditDefaultValueItem).ParentObjectGUID = Parent.GUID
                CType(tmp, EditDefaultValueItem).ParentPrefix = ""
                CType(tmp, EditDefaultValueItem).ParentGroup = "This"
                tmp.ShowDialog()
                If Host IsNot Nothing Then
                    Host("TGPropertyValues").Refresh()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Rejects keys that contain a dot, are empty or blank, or are already used by another row
        ''' of m_tb (case-insensitive); each rejection shows a message and resets Button to 0. InStr
        ''' returns 0 for a Nothing key, so Nothing passes the dot test and reaches the empty-key
        ''' branch.
        ''' </summary>
        Private Function Validate() As Boolean
            Dim Key As String = CType(Properties("Key").Value, String)
            ' The message service is resolved from the container and bound to this item before any
            ' message is shown.
            Dim tmp As IInteractive = Nortavex.ContainerFactory.GetItem(Of IInteractive)()
            tmp.Init(Me)
            If InStr(Key, ".") > 0 Then
                '------ key contains a dot ------
                tmp.ShowInformation(New ShowInformationInfo With {.Message = "KeyContainsDot", .IsExclamation = True})
                'Return value
                Properties("Button").Value = 0
                Return False

            ElseIf Key Is Nothing OrElse Key.Trim = "" Then
                '------ key empty ------
                tmp.ShowInformation(New ShowInformationInfo With {.Message = "KeyEmpty", .IsExclamation = True})
                'Return value
                Properties("Button").Value = 0
                Return False

            Else
                '------ ok, check if key already exists? ------
                For i As Integer = 0 To m_tb.RowCount - 1
                    ' The current row is skipped so an unchanged key passes; for example, editing
                    ' row 0 with key "save" fails if row 2 holds "Save".
                    If i <> m_tb.CurrentRowIndex Then
                        If String.Equals(m_tb.GetValueAsString(i, "Key"), Key, StringComparison.InvariantCultureIgnoreCase) Then
                            tmp.ShowInformation(New ShowInformationInfo With {.Message = "KeyExists", .IsExclamation = True})
                            'Return value
                            Properties("Button").Value = 0
                            Return False
                        End If
                    End If
                Next i
                Return True

            End If
        End Function
        ''' <summary>
        ''' Does nothing while Host is Nothing. Each type sets whether InputMethod and
        ''' InputCreateGUID are visible and which containers show, while the Do flags collect the
        ''' shared inputs that are switched after the Select.
        ''' </summary>
        Private Sub CheckType()
            If Host IsNot Nothing Then
                Dim DoCaption As Boolean = True
                Dim DoAvail As Boolean = True
                Dim DoRestriction As Boolean = True
                Dim DoSecurity As Boolean = True
                ' Only CreateItem with a group GUID, MenuStructure, and the phone, mail and SMS
                ' types turn on the group-structure input.
                Dim DoStructure As Boolean = False

                Try
                    Dim type As ActionType = CType(Properties("Type").Value, Byte)
                    Select Case type
                        Case ActionType.CreateItem
                            Host("InputMethod").Visible = False
                            Host("InputCreateGUID").Visible = True
                            ' CreateItem shows the structure choice only when CreateGUID names a
                            ' business object group, not a single business object.
                            DoStructure = CType(Properties("CreateGUID").Value, String) <> "" AndAlso Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(CType(Properties("CreateGUID").Value, String))
                            Host.TryChangeContainerVisibility("ContainerActionHistory", True)
                            Host.TryChangeContainerVisibility("ContainerDefaultValues", True)
                            Host.TryChangeContainerVisibility("ContainerPropertyValues", False)
                        Case ActionType.Method
                            Host("InputMethod").Visible = True
                            Host("InputCreateGUID").Visible = False
                            Host.TryChangeContainerVisibility("ContainerActionHistory", True)
                            Host.TryChangeContainerVisibility("ContainerDefaultValues", False)
                            Host.TryChangeContainerVisibility("ContainerPropertyValues", False)
                        Case ActionType.PropertyChange
                            Host("InputMethod").Visible = False
                            Host("InputCreateGUID").Visible = False
                            Host.TryChangeContainerVisibility("ContainerActionHistory", True)
                            Host.TryChangeContainerVisibility("ContainerDefaultValues", False)
                            Host.TryChangeContainerVisibility("ContainerPropertyValues", True)
                        Case ActionType.MenuStructure
                            Host("InputMethod").Visible = False
                            Host("InputCreateGUID").Visible = False
                            DoStructure = True
                            Host.TryChangeContainerVisibility("ContainerActionHistory", False)
                            Host.TryChangeContainerVisibility("ContainerDefaultValues", False)
                            Host.TryChangeContainerVisibility("ContainerPropertyValues", False)
                        ' Separators hide caption, picture, open style and the security container
                        ' but keep availability.
                        Case ActionType.Separator
                            Host("InputMethod").Visible = False
                            Host("InputCreateGUID").Visible = False
                            DoCaption = False
                            DoAvail = True
                            DoSecurity = False
                            DoRestriction = False
                            Host.TryChangeContainerVisibility("ContainerActionHistory", False)
                            Host.TryChangeContainerVisibility("ContainerDefaultValues", False)
                            Host.TryChangeContainerVisibility("ContainerPropertyValues", False)

                        Case ActionType.AddAttachment
                            Host("InputMethod").Visible = False
                            Host("InputCreateGUID").Visible = False
                            DoSecurity = False

                            ' Attachment actions get caption key and picture "AddAttachment" when
                            ' these are empty, and ShowInToolbar is forced to 1 on every CheckType
                            ' call for this type.
                            If CType(Properties("CaptionKey").Value, String) = "" Then
                                Properties("CaptionKey").Value = "AddAttachment"
                            End If
                            If CType(Properties("PictureID").Value, String) = "" Then
                                Properties("PictureID").Value = "AddAttachment"
                            End If
                            Properties("ShowInToolbar").Value = 1L
                            Host.TryChangeContainerVisibility("ContainerActionHistory", True)
                            Host.TryChangeContainerVisibility("ContainerDefaultValues", False)
                            Host.TryChangeContainerVisibility("ContainerPropertyValues", False)

                        ' Phone, mail and SMS actions share one branch and also enable the
                        ' structure and custom-string inputs.
                        Case ActionType.PhoneCall, ActionType.SendEmail, ActionType.SendSms
                            Host("InputMethod").Visible = False
                            Host("InputCreateGUID").Visible = False
                            DoStructure = True
                            Host.TryChangeContainerVisibility("ContainerActionHistory", True)
                            Host.TryChangeContainerVisibility("ContainerDefaultValues", False)
                            Host.TryChangeContainerVisibility("ContainerPropertyValues", False)

                    End Select
                    ' The caption container and the picture input share DoCaption; each control
                    ' access has its own Try, so a form lacking one control still gets the
                    ' remaining settings.
                    Host.TryChangeContainerVisibility("ContainerActionCaptionKey", DoCaption)
                    Try
                        Host("InputControlPictureKey").Visible = DoCaption
                    Catch

                    End Try
                    Host.TryChangeContainerVisibility("ContainerActionAvailability", DoAvail)
                    Try
                        ' The open-style input follows DoSecurity rather than a flag of its own.
                        Host("InputOpenStyle").Visible = DoSecurity
                    Catch

                    End Try
                    Try
                        ' The custom-string input is shown only for phone, mail and SMS actions.
                        Host("InputCustomString").Visible = (type = ActionType.PhoneCall OrElse type = ActionType.SendEmail OrElse type = ActionType.SendSms)
                    Catch
                    End Try
                    Try
                        Host("InputGroupStructure").Visible = DoStructure
                        ' Hiding the structure input also resets GroupStructureType to Inline, so
                        ' a type without that choice does not keep another value.
                        If DoStructure = False Then
                            Properties("GroupStructureType").Value = GroupStructureType.Inline
                        End If
                    Catch

                    End Try
                    ' The security container follows DoRestriction, which only the separator type
                    ' clears.
                    Host.TryChangeContainerVisibility("ContainerActionSecurity", DoRestriction)
                Catch ex As Exception
                    ' Exceptions are traced and not rethrown, so they never reach the caller of
                    ' CheckType.
                    Portal.m_Trace.BW2Trace(ex, Me)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Builds the full default-value list for a target: CreateGUID is looked up first as a
        ''' business object, then as a business object group. An empty or unknown GUID yields only
        ''' the three columns with no rows.
        ''' </summary>
        Private Function GetDefaultsTable(CreateGUID As String) As Table
            Dim boi As Infos.BusinessObjectInfo
            Dim bogi As Infos.BusinessObjectGroupInfo

            If CreateGUID <> "" Then
                If Portal.ConfigurationInfo.BusinessObjectInfos.Exists(CreateGUID) Then
                    boi = Portal.ConfigurationInfo.BusinessObjectInfos(CreateGUID)
                ElseIf Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(CreateGUID) Then
                    bogi = Portal.ConfigurationInfo.BusinessObjectGroupInfos(CreateGUID)
                End If
            End If

            Dim defaultTable = New Table()
            defaultTable.Columns.Add("BusinessObjectGuid", DataTypeEnum.tUniqueID)
            defaultTable.Columns.Add("Name", DataTypeEnum.tString)
            defaultTable.Columns.Add("Value", DataTypeEnum.tString)

            Dim i As Integer

            ' Business object: one row per property name, with BusinessObjectGuid left unset;
            ' AddOldDefaults later stamps such rows as union rows.
            If boi IsNot Nothing Then
                Dim pn() As String = boi.GetPropertyNames()
                ' Rows.Add(n) appends n rows at once, so the loop fills indexes 0 to n-1.
                defaultTable.Rows.Add(pn.Length)
                For i = 0 To pn.GetUpperBound(0)
                    defaultTable.SetValue(i, "Name", pn(i))
                Next i
            ElseIf bogi IsNot Nothing Then
                Dim members As New Hashtable
                Dim startRow As Integer
                ' Group: each non-empty member GUID in the comma-separated MembersGUID adds one
                ' row per property tagged with that member's GUID, followed by one union row per
                ' distinct name. For example, members A with Name, City and B with Name, Zip give
                ' four member rows plus union rows Name, City, Zip.
                For Each g As String In Split(bogi.MembersGUID, ",")
                    If g <> "" Then
                        boi = Portal.ConfigurationInfo.BusinessObjectInfos(g)
                        Dim pn() As String = boi.GetPropertyNames()
                        ' startRow marks where this member's block begins, after all earlier
                        ' members' rows.
                        startRow = defaultTable.RowCount
                        defaultTable.Rows.Add(pn.Length)
                        For ii As Integer = 0 To pn.GetUpperBound(0)
                            defaultTable.SetValue(startRow + ii, "Name", pn(ii))
                            defaultTable.SetValue(startRow + ii, "BusinessObjectGuid", boi.GUID)
                            ' The Hashtable only collects distinct names, compared
                            ' case-sensitively; union rows follow its enumeration order, not
                            ' member order.
                            members(pn(ii)) = 1
                        Next ii
                    End If
                Next g
                ' startRow now points past the member rows, where the union rows begin.
                startRow = defaultTable.RowCount
                defaultTable.Rows.Add(members.Count)
                For Each item As DictionaryEntry In members
                    defaultTable.SetValue(startRow, "Name", CType(item.Key, String))
                    defaultTable.SetValue(startRow, "BusinessObjectGuid", "BW2UnionDefaultValues")
                    startRow += 1
                Next item
            End If

            Return defaultTable
        End Function
        ''' <summary>
        ''' Builds a two-column Name/Value list for a single business object; lookup failures are
        ''' swallowed and give an empty two-column table. The missing BusinessObjectGuid column is
        ''' what AddOldDefaults maps to the union prefix.
        ''' </summary>
        Private Function __GetDefaultsTable(CreateGUID As String) As Table
            Dim bo As Infos.BusinessObjectInfo = Nothing
            If CreateGUID <> "" Then
                Try
                    bo = Portal.ConfigurationInfo.BusinessObjectInfos(CreateGUID)
                Catch
                End Try
            End If
            If bo Is Nothing Then
                Dim tb As New Table
                tb.Columns.Add("Name", BW2Global.DataTypeEnum.tString)
                tb.Columns.Add("Value", BW2Global.DataTypeEnum.tString)
                Return tb
            Else
                Dim pn() As String = bo.GetPropertyNames

                Dim tb As New Table
                tb.Rows.Add(pn.Length)
                tb.Columns.Add("Name", BW2Global.DataTypeEnum.tString)
                tb.Columns.Add("Value", BW2Global.DataTypeEnum.tString)

                For i As Integer = 0 To pn.GetUpperBound(0)
                    tb.SetValue(i, "Name", pn(i))
                Next i
                Return tb
            End If

        End Function

        ''' <summary>
        ''' Copies values from the previous defaults table into the newly built m_tbDefaults by
        ''' matching "objectGuid/lowercase name" keys, and rows without a match get an empty Value.
        ''' For example, old row G/City = "Berlin" and new row G/CITY both map to "G/city", so
        ''' "Berlin" is carried over.
        ''' </summary>
        Private Sub AddOldDefaults(tb As Table)
            Dim oldDict As New Hashtable
            Dim k As String
            For i As Integer = 0 To tb.RowCount - 1
                k = CType(tb.GetValue(i, "Name"), String).ToLower(System.Globalization.CultureInfo.InvariantCulture)
                ' An old table without a BusinessObjectGuid column has all its rows keyed under
                ' the union prefix.
                If tb.Columns("BusinessObjectGuid") Then
                    k = CType(tb.GetValue(i, "BusinessObjectGuid"), String) & "/" & k
                Else
                    k = "BW2UnionDefaultValues/" & k
                End If
                ' For duplicate keys the first old row wins.
                If Not oldDict.ContainsKey(k) Then
                    oldDict.Add(k, i)
                End If
            Next i

            For i As Integer = 0 To m_tbDefaults.RowCount - 1
                k = CType(m_tbDefaults.GetValue(i, "Name"), String).ToLower(System.Globalization.CultureInfo.InvariantCulture)
                ' New rows with an empty object GUID are keyed as union rows and stamped with that
                ' prefix, so the next merge keys them the same way.
                If m_tbDefaults.Columns("BusinessObjectGuid") AndAlso CType(m_tbDefaults.GetValue(i, "BusinessObjectGuid"), String) <> "" Then
                    k = CType(m_tbDefaults.GetValue(i, "BusinessObjectGuid"), String) & "/" & k
                Else
                    k = "BW2UnionDefaultValues/" & k
                    m_tbDefaults.SetValue(i, "BusinessObjectGuid", "BW2UnionDefaultValues")
                End If
                ' Values for names the new target no longer has are simply dropped.
                If oldDict.ContainsKey(k) Then
                    m_tbDefaults.SetValue(i, "Value", tb.GetValue(CType(oldDict(k), Integer), "Value"))
                Else
                    m_tbDefaults.SetValue(i, "Value", "")
                End If
            Next i
        End Sub

        ''' <summary>
        ''' Lists the parent business object's properties from its regular and stream property
        ''' tables, one row per name with Value and Null unset. A parent that is not a
        ''' BusinessObjectBase yields an empty three-column table.
        ''' </summary>
        Private Function GetPropertyValuesTable() As Table
            Dim Table = New Table()
            Table.Columns.Add("Name", DataTypeEnum.tString)
            Table.Columns.Add("Value", DataTypeEnum.tString)
            Table.Columns.Add("Null", DataTypeEnum.tBoolean)

            If TypeOf Parent Is BusinessObjectBase Then
                Dim Obj = CType(Parent, BusinessObjectBase)

                ' Parent properties values
                For i As Int32 = 0 To Obj.m_tbProperties.RowCount - 1
                    ' Regular properties whose SQLDatatype is image (case-insensitive) are
                    ' skipped.
                    If Not String.Equals(Obj.m_tbProperties.GetValueAsString(i, "SQLDatatype"), "image", StringComparison.InvariantCultureIgnoreCase) Then
                        Table.Rows.Add(1)
                        Table.SetValue(Table.RowCount - 1, "Name", CType(Obj.m_tbProperties.GetValue(i, "PropertyName"), String))
                    End If
                Next i

                ' Parent stream properties values
                For i As Int32 = 0 To Obj.m_tbStreamProperties.RowCount - 1
                    ' Stream properties with Datatype 9 are skipped.
                    If CType(Obj.m_tbStreamProperties.GetValue(i, "Datatype"), Int32) <> 9 Then
                        Table.Rows.Add(1)
                        Table.SetValue(Table.RowCount - 1, "Name", CType(Obj.m_tbStreamProperties.GetValue(i, "PropertyName"), String))
                    End If
                Next i

                Return Table
            End If
            Return Table
        End Function

        ''' <summary>
        ''' Keeps the rule that a row marked Null has an empty Value: ticking Null clears Value,
        ''' while unticking it leaves Value alone. Writing Value raises Changed again for a column
        ''' other than Null, so the handler does not loop.
        ''' </summary>
        Private Sub m_tbPropertyValues_Changed(RowIndex As Integer, ColIndex As Integer) Handles m_tbPropertyValues.Changed
            If String.Equals(m_tbPropertyValues.Columns.Column(ColIndex).Name, "null", StringComparison.InvariantCultureIgnoreCase) _
              AndAlso CBool(m_tbPropertyValues.GetValue(RowIndex, "Null")) Then
                m_tbPropertyValues.SetValue(RowIndex, "Value", "")
            End If
        End Sub
    End Class
End Namespace
