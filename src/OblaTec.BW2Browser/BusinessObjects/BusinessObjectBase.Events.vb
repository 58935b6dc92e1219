' Keeps a business object's editor tables in step with the user's actions: it upgrades older
' action tables to the current column layout, turns tree-grid context-menu events into named menu
' clicks, and runs those menu commands against the in-memory tables. The stream-property,
' calculated-property, group and action commands follow one pattern: change the table, refresh the
' matching grid in Host, then serialize the table with SaveTable into the matching entry of
' Properties. Several handlers leave the table's current row on the row being edited, and the
' dialogs that follow depend on that. Actions can also be read back by key into an ActionInfo
' object.
Option Strict On
Option Explicit On

Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Global
Imports System.Web
Imports System.Windows.Forms


Namespace BusinessObjects
    Partial Public Class BusinessObjectBase
        Inherits OverridableBusinessItem


#Region "Variables"

#End Region

#Region "Methods"

        ''' <summary>
        ''' Brings an actions table up to the current column layout. Columns(name) is used here as
        ''' an existence test, so only missing columns are added and a table that is already current
        ''' is left unchanged. Columns added in the first block stay empty for existing rows, while
        ''' the later blocks also fill in a default for every existing row.
        ''' </summary>
        Private Sub AddActionFields(tb As Tools.Table)

            'Add columns not existing in the table.
            If (Not tb.Columns("Type")) Then tb.Columns.Add("Type", DataTypeEnum.tInteger)
            If (Not tb.Columns("Key")) Then tb.Columns.Add("Key", DataTypeEnum.tString)
            If (Not tb.Columns("PictureID")) Then tb.Columns.Add("PictureID", DataTypeEnum.tString)
            If (Not tb.Columns("Parameters")) Then tb.Columns.Add("Parameters", DataTypeEnum.tString)
            If (Not tb.Columns("ShowInToolbar")) Then tb.Columns.Add("ShowInToolbar", DataTypeEnum.tInteger)
            If (Not tb.Columns("RibbonProperties")) Then tb.Columns.Add("RibbonProperties", DataTypeEnum.tString)
            If (Not tb.Columns("CaptionKey")) Then tb.Columns.Add("CaptionKey", DataTypeEnum.tString)
            If (Not tb.Columns("ToolTipTextKey")) Then tb.Columns.Add("ToolTipTextKey", DataTypeEnum.tString)
            If (Not tb.Columns("ActionTextKey")) Then tb.Columns.Add("ActionTextKey", DataTypeEnum.tString)
            If (Not tb.Columns("Action_ID")) Then tb.Columns.Add("Action_ID", DataTypeEnum.tDecimal)
            If (Not tb.Columns("Action_Level")) Then tb.Columns.Add("Action_Level", DataTypeEnum.tInteger)
            If (Not tb.Columns("Action_Order")) Then tb.Columns.Add("Action_Order", DataTypeEnum.tInteger)
            If (Not tb.Columns("SecurityEnabled")) Then tb.Columns.Add("SecurityEnabled", DataTypeEnum.tBoolean)
            ' Roles, TableDefaultValues and TablePropertyValues hold serialized tables as byte
            ' arrays; GetActionTableValue turns them back into Tools.Table instances.
            If (Not tb.Columns("Roles")) Then tb.Columns.Add("Roles", DataTypeEnum.tByteArray)
            If (Not tb.Columns("SQLRestriction")) Then tb.Columns.Add("SQLRestriction", DataTypeEnum.tString)
            If (Not tb.Columns("RestrictionStyle")) Then tb.Columns.Add("RestrictionStyle", DataTypeEnum.tInteger)
            If (Not tb.Columns("TableDefaultValues")) Then tb.Columns.Add("TableDefaultValues", DataTypeEnum.tByteArray)
            If (Not tb.Columns("TablePropertyValues")) Then tb.Columns.Add("TablePropertyValues", DataTypeEnum.tByteArray)
            If (Not tb.Columns("CurrentCaption")) Then tb.Columns.Add("CurrentCaption", DataTypeEnum.tString)


            ' Rows are backfilled only when the column is new, so values already stored are never
            ' overwritten. Every existing row gets SubStructureOrInline3, whatever its action
            ' type.
            If (Not tb.Columns("GroupStructureType")) Then
                tb.Columns.Add("GroupStructureType", DataTypeEnum.tInteger)

                For i As Integer = 0 To (tb.RowCount - 1)
                    Dim atype As Byte = CByte(tb.GetValue(i, "Type"))
                    tb.SetValue(i, "GroupStructureType", ActionInfo.GroupStructureType.SubStructureOrInline3)
                Next
            End If
            ' The default open style depends on the row's Type. For example, a PropertyChange row
            ' gets OpenForWrite, a CreateItem row gets OpenReadOnly and any other type gets
            ' Normal.
            If (Not tb.Columns("ItemOpenStyle")) Then
                tb.Columns.Add("ItemOpenStyle", DataTypeEnum.tInteger)

                For i As Integer = 0 To (tb.RowCount - 1)
                    Dim atype As ActionInfo.ActionType = CType(tb.GetValue(i, "Type"), ActionInfo.ActionType)
                    If atype = ActionInfo.ActionType.PropertyChange Then
                        tb.SetValue(i, "ItemOpenStyle", OpenStyle.OpenForWrite)
                    ElseIf atype = ActionInfo.ActionType.CreateItem Then
                        tb.SetValue(i, "ItemOpenStyle", OpenStyle.OpenReadOnly)
                    Else
                        tb.SetValue(i, "ItemOpenStyle", OpenStyle.Normal)
                    End If
                Next
            End If

            ' Method and PropertyChange actions default to being available on a multiple
            ' selection; every other type defaults to single selection.
            If (Not tb.Columns("ControlActionAvailability")) Then
                tb.Columns.Add("ControlActionAvailability", DataTypeEnum.tInteger)

                For i As Integer = 0 To (tb.RowCount - 1)
                    Dim atype As ActionInfo.ActionType = CType(tb.GetValue(i, "Type"), ActionInfo.ActionType)
                    If atype = ActionInfo.ActionType.Method OrElse atype = ActionInfo.ActionType.PropertyChange Then
                        tb.SetValue(i, "ControlActionAvailability", ActionInfo.ControlActionAvailability.MultipleSelect)
                    Else
                        tb.SetValue(i, "ControlActionAvailability", ActionInfo.ControlActionAvailability.SingleSelect)
                    End If
                Next
            End If

            ' Existing rows get an empty string rather than no value, so later string reads of
            ' CustomString see "" for upgraded tables.
            If (Not tb.Columns("CustomString")) Then
                tb.Columns.Add("CustomString", DataTypeEnum.tString)
                For i As Integer = 0 To (tb.RowCount - 1)
                    tb.SetValue(i, "CustomString", "")
                Next
            End If

        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' Triggers when a control raises an event
        ''' </summary>
        ''' <param name="sender">Sender</param>
        ''' <param name="e">Event args</param>
        Protected Overrides Sub OnControlEvent(sender As Forms.Control, e As Forms.ControlEventArg)
            ' Dispatch is by the sending control's name and then by the event name. Events with no
            ' matching case fall through with Handled unchanged. New and delete requests are
            ' redirected to the menu item with the matching key; those keys are the ones handled
            ' in OnMenuItemClickInternal.
            Select Case sender.Name
                Case "TGBusinessObjectGroups"
                    If e.Name = "MenuItem.NewItem" Then
                        e.Handled = True
                        Menus("AddBusinessObjectGroup").Click()
                    ElseIf e.Name = "MenuItem.DeleteItem" Then
                        e.Handled = True
                        Menus("RemoveBusinessObjectGroup").Click()
                    End If
                ' The plain properties grid supports only open and refresh. Refresh calls
                ' UpdateTable without marking the event handled.
                Case "TGProperties"
                    If e.Name = "MenuItem.OpenItem" Then
                        e.Handled = True
                        'Open property
                        If OpenProperty() Then
                            ' The grid is refreshed and the table is re-serialized only when
                            ' OpenProperty reports success, so a cancelled edit leaves the stored
                            ' value untouched.
                            DirectCast(sender, TreeGrid).RefreshData()
                            Properties("TableProperties").Value = SaveTable(m_tbProperties)
                        End If
                    ElseIf e.Name = "MenuItem.Refresh" Then
                        UpdateTable()
                    End If
                Case "TGActions"
                    If e.Name = "MenuItem.OpenItem" Then
                        e.Handled = True
                        'Open action
                        OpenAction()
                        ' Host can be Nothing, and then the grid refresh is skipped.
                        If (Not Host Is Nothing) Then
                            DirectCast(Host("TGActions"), TreeGrid).RefreshData()
                            DirectCast(Host("TGActions"), TreeGrid).Refresh()
                        End If
                    ElseIf e.Name = "MenuItem.NewItem" Then
                        e.Handled = True
                        Menus("AddAction").Click()
                    ElseIf e.Name = "MenuItem.DeleteItem" Then
                        e.Handled = True
                        Menus("RemoveAction").Click()
                    ElseIf TypeOf e Is TreeGrid.RefreshingData Then
                        UpdateCurrentCaptionsForTable(DirectCast(e, TreeGrid.RefreshingData).Table)
                    End If
                ' Stream properties are only refreshed on a successful open; this branch does not
                ' save the table.
                Case "TGStreamProperties"
                    If e.Name = "MenuItem.OpenItem" Then
                        e.Handled = True
                        'Open property
                        If OpenStreamProperty() Then DirectCast(sender, TreeGrid).RefreshData()
                    ElseIf e.Name = "MenuItem.NewItem" Then
                        e.Handled = True
                        Menus("AddStreamProperty").Click()
                    ElseIf e.Name = "MenuItem.DeleteItem" Then
                        e.Handled = True
                        Menus("RemoveStreamProperty").Click()
                    End If
                ' Follows the same pattern as the stream properties: the grid is refreshed only if
                ' the dialog reports success.
                Case "TGCalculatedProperties"
                    If e.Name = "MenuItem.OpenItem" Then
                        e.Handled = True
                        'Open Calculated Property
                        If OpenCalculatedProperty() Then DirectCast(sender, TreeGrid).RefreshData()
                    ElseIf e.Name = "MenuItem.NewItem" Then
                        e.Handled = True
                        Menus("AddCalculatedProperty").Click()
                    ElseIf e.Name = "MenuItem.DeleteItem" Then
                        e.Handled = True
                        Menus("RemoveCalculatedProperty").Click()
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Handles menu commands by their Key. Most commands that change a table end by writing
        ''' SaveTable(table) into the matching entry of Properties, so the stored value matches the
        ''' grid.
        ''' </summary>
        Protected Friend Overrides Sub OnMenuItemClickInternal(sender As Tools.MenuItem, Button As System.Windows.Forms.MouseButtons)

            Select Case sender.Key
                Case "CopyProperties"
                    CopySelectedProperties()
                Case "RefreshPropertyTable"
                    UpdateTable()
                Case "AddStreamProperty"

                    ' Appends a row and makes it current, because OpenStreamProperty edits the
                    ' current row. The defaults are Field "Stream_Stream0" and Datatype 1;
                    ' ListStrict is set only on tables that have that column.
                    m_tbStreamProperties.Rows.Add(1)
                    m_tbStreamProperties.CurrentRowIndex = m_tbStreamProperties.RowCount - 1
                    m_tbStreamProperties.SetValue(m_tbStreamProperties.CurrentRowIndex, "Field", "Stream_Stream0")
                    m_tbStreamProperties.SetValue(m_tbStreamProperties.CurrentRowIndex, "Datatype", 1)
                    If m_tbStreamProperties.Columns("ListStrict") Then _
                                               m_tbStreamProperties.SetValue(m_tbStreamProperties.CurrentRowIndex, "ListStrict", True)
                    ' If the dialog is cancelled, the new row is removed again and nothing is
                    ' saved. The table is serialized only on success.
                    If (Not OpenStreamProperty()) Then
                        Dim rowindex As Integer = m_tbStreamProperties.CurrentRowIndex
                        ' The current row is cleared before the delete so the current row never
                        ' points at the removed index.
                        m_tbStreamProperties.CurrentRowIndex = -1
                        m_tbStreamProperties.DeleteRow(rowindex)
                        DirectCast(Host("TGStreamProperties"), TreeGrid).RefreshData()
                    Else
                        DirectCast(Host("TGStreamProperties"), TreeGrid).RefreshData()
                        Properties("TableStreamProperties").Value = SaveTable(m_tbStreamProperties)
                    End If


                Case "RemoveStreamProperty"
                    ' Guards against having no selection (-1) and against a stale index past the
                    ' end. For example, with 3 rows only indexes 0 to 2 are removed.
                    If (m_tbStreamProperties.CurrentRowIndex >= 0 AndAlso m_tbStreamProperties.CurrentRowIndex < m_tbStreamProperties.RowCount) Then
                        Dim rowindex As Integer = m_tbStreamProperties.CurrentRowIndex
                        m_tbStreamProperties.CurrentRowIndex = -1
                        m_tbStreamProperties.DeleteRow(rowindex)
                        DirectCast(Host("TGStreamProperties"), TreeGrid).RefreshData()
                        Properties("TableStreamProperties").Value = SaveTable(m_tbStreamProperties)
                    End If

                ' New calculated properties default to Field "(internal)", Datatype 1 and
                ' read-only. The row is made current for OpenCalculatedProperty.
                Case "AddCalculatedProperty"
                    'Adds a row to calculatedproperties
                    m_tbCalculatedProperties.Rows.Add(1)
                    m_tbCalculatedProperties.CurrentRowIndex = m_tbCalculatedProperties.RowCount - 1
                    m_tbCalculatedProperties.SetValue(m_tbCalculatedProperties.CurrentRowIndex, "Field", "(internal)")
                    m_tbCalculatedProperties.SetValue(m_tbCalculatedProperties.CurrentRowIndex, "Datatype", 1)
                    m_tbCalculatedProperties.SetValue(m_tbCalculatedProperties.CurrentRowIndex, "Editable", PropertyInfo.Editable.ReadOnly)

                    ' A cancelled dialog removes the placeholder row. On success the table is
                    ' saved before the grid is refreshed.
                    If (Not OpenCalculatedProperty()) Then
                        Dim rowindex As Integer = m_tbCalculatedProperties.CurrentRowIndex
                        m_tbCalculatedProperties.CurrentRowIndex = -1
                        m_tbCalculatedProperties.DeleteRow(rowindex)
                        DirectCast(Host("TGCalculatedProperties"), TreeGrid).RefreshData()
                    Else
                        Properties("TableCalculatedProperties").Value = SaveTable(m_tbCalculatedProperties)
                        DirectCast(Host("TGCalculatedProperties"), TreeGrid).RefreshData()
                    End If

                Case "RemoveCalculatedProperty"
                    ' Uses the same selection range check as the stream property removal.
                    If (m_tbCalculatedProperties.CurrentRowIndex >= 0 AndAlso m_tbCalculatedProperties.CurrentRowIndex < m_tbCalculatedProperties.RowCount) Then
                        Dim rowindex As Integer = m_tbCalculatedProperties.CurrentRowIndex
                        m_tbCalculatedProperties.CurrentRowIndex = -1
                        m_tbCalculatedProperties.DeleteRow(rowindex)
                        Properties("TableCalculatedProperties").Value = SaveTable(m_tbCalculatedProperties)
                        DirectCast(Host("TGCalculatedProperties"), TreeGrid).RefreshData()
                    End If

                ' Group membership is added through BrowseBOGroups; this handler does nothing
                ' more.
                Case "AddBusinessObjectGroup"
                    BrowseBOGroups()

                Case "RemoveBusinessObjectGroup"
                    If (m_tbBusinessObjectGroups.CurrentRowIndex >= 0 AndAlso m_tbBusinessObjectGroups.CurrentRowIndex < m_tbBusinessObjectGroups.RowCount) Then
                        ' The group to remove is identified by its CG_GUID value in the selected
                        ' row.
                        Dim guidgroup As String = m_tbBusinessObjectGroups.GetValueAsString(m_tbBusinessObjectGroups.CurrentRowIndex, "CG_GUID")
                        RemoveFromGroup(guidgroup)
                        Dim groupGrid As TreeGrid = DirectCast([Host]("TGBusinessObjectGroups"), TreeGrid)
                        ' The grid is rebound to m_tbBusinessObjectGroups before the refresh, so
                        ' it shows whatever table instance that field holds after RemoveFromGroup.
                        groupGrid.InnerTable = m_tbBusinessObjectGroups
                        groupGrid.RefreshData()
                    End If

                ' Creates a CreateItem action and edits it in a dialog created from a GUID. The
                ' dialog works directly on m_tbActions.
                Case "AddAction"
                    Dim Tg As TreeGrid = DirectCast(([Host]("TGActions")), TreeGrid)
                    Dim m_tb As Tools.Table = Tg.InnerTable
                    AddAction(ActionInfo.ActionType.CreateItem)
                    Dim mDlg As BusinessItem = CreateItem("404428f3-a172-4106-bcbe-6e986d9ae8b2", False)
                    CType(mDlg, ActionItem).Table = m_tbActions
                    mDlg.ShowDialog()
                    ' A Button value of 1 means the dialog was confirmed. Any other value deletes
                    ' the grid table's current row, which assumes that row is the one just added.
                    If CInt(mDlg.Properties("Button").Value) = 1 Then
                        Properties("TableActions").Value = SaveTable(m_tbActions)
                        UpdateCurrentCaptionsForTable(m_tbActions)
                    Else
                        m_tb.DeleteRow(m_tb.CurrentRowIndex)
                    End If
                    mDlg.Close()
                    ' The order matters: reload the raw data, rebuild the level order, recompute
                    ' the captions, then redraw. This runs whether the dialog was confirmed or
                    ' not.
                    Tg.RefreshDataRaw()
                    Tg.SetTableLevelOrder(False)
                    UpdateCurrentCaptionsForTable(m_tbActions)
                    Tg.RefreshData()
                    m_tb = Nothing

                Case "RemoveAction"
                    ' The row is deleted and saved even when Host is Nothing; only the grid
                    ' refresh depends on Host.
                    If (m_tbActions.CurrentRowIndex >= 0 AndAlso m_tbActions.CurrentRowIndex < m_tbActions.RowCount) Then
                        m_tbActions.DeleteRow(m_tbActions.CurrentRowIndex)
                        If (Not Host Is Nothing) Then
                            DirectCast(Host("TGActions"), TreeGrid).RefreshDataRaw()
                            DirectCast(Host("TGActions"), TreeGrid).SetTableLevelOrder(False)
                            DirectCast(Host("TGActions"), TreeGrid).RefreshData()
                        End If
                        'save the table
                        Properties("TableActions").Value = SaveTable(m_tbActions)
                    End If

                ' Separators need no dialog, so the row is added with no refresh or save in this
                ' handler.
                Case "CreateActionSeparator"
                    AddAction(ActionInfo.ActionType.Separator)

                ' A menu structure is added and opened at once. Then the captions are recomputed
                ' and the grid is redrawn if Host exists.
                Case "CreateActionStructure"
                    AddAction(ActionInfo.ActionType.MenuStructure)
                    OpenAction()
                    UpdateCurrentCaptionsForTable(m_tbActions)
                    If (Not Host Is Nothing) Then
                        DirectCast(Host("TGActions"), TreeGrid).RefreshData()
                        DirectCast(Host("TGActions"), TreeGrid).Refresh()
                    End If

                Case "CreateActionAttachment"
                    AddAction(ActionInfo.ActionType.AddAttachment)

                Case "CreateActionWizard"
                    ' The wizard needs this object's GUID and the live actions table before
                    ' FillList runs. Its changes land in m_tbActions itself.
                    Dim mItem As CreateActionItem = CType(CreateItem("47e8e2c6-1b67-4f0c-944f-680ec4fdc93a", False), CreateActionItem)
                    mItem.m_DestBrowseGUID = Me.GUID
                    mItem.m_tbActions = m_tbActions
                    mItem.FillList()
                    mItem.ShowDialog()

                    ' Only a confirmed wizard (Button = 1) triggers the level reorder and the
                    ' save. The dialog is closed on either outcome.
                    If CInt(mItem.Properties("Button").Value) = 1 Then
                        If Not Host Is Nothing Then
                            DirectCast(Host("TGActions"), TreeGrid).RefreshDataRaw()
                            DirectCast(Host("TGActions"), TreeGrid).SetTableLevelOrder(False)
                            DirectCast(Host("TGActions"), TreeGrid).RefreshData()
                        End If
                        Properties("TableActions").Value = SaveTable(m_tbActions)
                    End If
                    mItem.Close()

                Case "CopySelectedActions"
                    CopySelectedActions()

                Case "PasteSelectedActions"
                    PasteSelectedActions()
            End Select

        End Sub

        ''' <summary>
        ''' Builds an ActionInfo from the row whose Key equals key. Integer columns are cast
        ''' straight to their enums, and only the serialized table that matches the action type is
        ''' loaded.
        ''' </summary>
        Public Function GetActionByKey(key As String) As IUpdatableActionInfo

            Dim r As Integer = m_tbActions.GetRowIndex(key, "Key")
            ' The row found must also hold exactly the same Key string (ordinal, case-sensitive),
            ' otherwise this throws ArgumentException. For example, asking for "Open" when the row
            ' holds "open" throws.
            If (r < 0 OrElse Not String.Equals(m_tbActions.GetValueAsString(r, "Key"), key)) Then Throw New ArgumentException(String.Format("Action with key [{0}] is not found", key))

            Dim actioninfo As New ActionInfo(m_BusinessObjectInfo) With
                {
                    .m_Key = key,
                    .m_Type = CType(m_tbActions.GetValueAsInt32(r, "Type"), ActionInfo.ActionType),
                    .m_CaptionKey = m_tbActions.GetValueAsString(r, "CaptionKey"),
                    .m_ToolTipTextKey = m_tbActions.GetValueAsString(r, "ToolTipTextKey"),
                    .m_ActionTextKey = m_tbActions.GetValueAsString(r, "ActionTextKey"),
                    .m_PictureID = m_tbActions.GetValueAsString(r, "PictureID"),
                    .m_ShowInToolbar = CType(m_tbActions.GetValueAsInt32(r, "ShowInToolbar"), ActionInfo.ActionShowInToolbar),
                    .m_RestrictionStyle = CType(m_tbActions.GetValueAsInt32(r, "RestrictionStyle"), ActionInfo.ActionRestrictionStyle),
                    .m_ItemOpenStyle = CType(m_tbActions.GetValueAsInt32(r, "ItemOpenStyle"), OpenStyle),
                    .m_ControlActionStyle = CType(m_tbActions.GetValueAsInt32(r, "ControlActionAvailability"), ActionInfo.ControlActionAvailability),
                    .m_GroupStructureType = CType(m_tbActions.GetValueAsInt32(r, "GroupStructureType"), ActionInfo.GroupStructureType),
                    .m_Parameters = m_tbActions.GetValueAsString(r, "Parameters"),
                    .m_RibbonProperties = m_tbActions.GetValueAsString(r, "RibbonProperties"),
                    .m_SQLRestriction = m_tbActions.GetValueAsString(r, "SQLRestriction"),
                    .m_CustomString = m_tbActions.GetValueAsString(r, "CustomString"),
                    .m_Level = m_tbActions.GetValueAsInt32(r, "Action_Level"),
                    .m_Order = m_tbActions.GetValueAsInt32(r, "Action_Order")}

            ' The role table comes from the Roles bytes, and SecurityEnabled decides whether the
            ' role protector is active.
            actioninfo.m_RoleProtector.SetTable(GetActionTableValue(m_tbActions, r, "Roles"))
            actioninfo.m_RoleProtector.Active = m_tbActions.GetValueAsBoolean(r, "SecurityEnabled")
            ' Default values are loaded only for CreateItem actions and property values only for
            ' PropertyChange actions. For every other type both fields stay at their defaults.
            If actioninfo.m_Type = ActionInfo.ActionType.CreateItem Then actioninfo.m_tbDefaultValues = GetActionTableValue(m_tbActions, r, "TableDefaultValues")
            If actioninfo.m_Type = ActionInfo.ActionType.PropertyChange Then actioninfo.m_tbPropertyValues = GetActionTableValue(m_tbActions, r, "TablePropertyValues")
            Return actioninfo
        End Function

        ''' <summary>
        ''' Always returns a Table object. It is empty when the cell holds no byte array or a
        ''' zero-length one.
        ''' </summary>
        Private Function GetActionTableValue(tbActions As Tools.Table, rowIndex As Integer, propertyName As String) As Tools.Table

            Dim ret As New Tools.Table()
            Dim bytes As Byte() = Nothing
            Try
                ' DirectCast fails for any value that is not a Byte array, for example a DBNull
                ' cell. The failure is swallowed, so bytes stays Nothing and an empty table is
                ' returned.
                bytes = DirectCast(tbActions.GetValue(rowIndex, propertyName), Byte())
            Catch
            End Try
            If bytes IsNot Nothing Then
                If bytes.Length > 0 Then ret.SetBytes(bytes)
            End If
            Return ret
        End Function

        ''' <summary>
        ''' Applies the same exact-key test as GetActionByKey, but returns False instead of throwing
        ''' when the key is missing. A null or empty key throws ArgumentException.
        ''' </summary>
        Public Function ActionExists(key As String) As Boolean
            If String.IsNullOrEmpty(key) Then Throw New ArgumentException("key")

            Dim r As Integer = m_tbActions.GetRowIndex(key, "Key")
            Return r >= 0 AndAlso String.Equals(m_tbActions.GetValueAsString(r, "Key"), key)

        End Function
#End Region

    End Class

End Namespace
