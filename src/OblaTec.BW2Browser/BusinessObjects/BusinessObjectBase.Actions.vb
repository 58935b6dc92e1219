' Maintains a business object's configuration tables for actions, group membership and properties,
' and keeps each table in step with the serialized property that stores it. Actions live in
' m_tbActions. After creating or updating an action, the table is saved into the "TableActions"
' property and, when a Host is attached, the "TGActions" tree grid is reloaded. CreateAction
' validates its input and then delegates to AddAction, which renumbers Action_Order and assigns
' Action_ID and Action_Level. Group changes edit m_tbBusinessObjectGroups and write its bytes to
' "TableContentGroups". The Open* functions hand a property table to an edit dialog, and the
' decimal helpers store a Decimal as four Int32 values.
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools

Namespace BusinessObjects
Partial Public Class BusinessObjectBase
    Inherits OverridableBusinessItem


#Region "Actions"

    ''' <summary>
    ''' Modifies an existing action
    ''' </summary>
    ''' <param name="data">The new action information</param>
    Public Sub UpdateAction(data As IUpdatableActionInfo)
        ' A row is accepted only if its stored Key equals data.Key under ordinal, case-sensitive
        ' comparison. A negative index or a mismatch raises ArgumentException before anything is
        ' modified.
        Dim rowIndex As Integer = m_tbActions.GetRowIndex(data.Key, "Key")
        If rowIndex < 0 OrElse Not String.Equals(m_tbActions.GetValueAsString(rowIndex, "Key"), data.Key) Then
            Throw New ArgumentException($"Action with key [{data.Key}] is not found")
        End If

        ' Each column is compared first and written only when it differs. An update whose data
        ' matches the row leaves the table, the "TableActions" property and the grid untouched.
        Dim hasChanges As Boolean = False
        ' Byte-sized columns are read as Int32 and narrowed with CByte before comparison, so a
        ' stored value outside 0 to 255 raises OverflowException here.
        If CByte(m_tbActions.GetValueAsInt32(rowIndex, "Type")) <> data.Type Then
            m_tbActions.SetValue(rowIndex, "Type", data.Type)
            hasChanges = True
        End If
        If m_tbActions.GetValueAsBoolean(rowIndex, "SecurityEnabled") <> data.SecurityEnabled Then
            m_tbActions.SetValue(rowIndex, "SecurityEnabled", data.SecurityEnabled)
            hasChanges = True
        End If
        ' String columns use ordinal, case-sensitive String.Equals, so a change in letter case
        ' alone counts as a change and is written.
        If Not String.Equals(m_tbActions.GetValueAsString(rowIndex, "CaptionKey"), data.CaptionKey) Then
            m_tbActions.SetValue(rowIndex, "CaptionKey", data.CaptionKey)
            hasChanges = True
        End If
        If Not String.Equals(m_tbActions.GetValueAsString(rowIndex, "ToolTipTextKey"), data.ToolTipTextKey) Then
            m_tbActions.SetValue(rowIndex, "ToolTipTextKey", data.ToolTipTextKey)
            hasChanges = True
        End If
        If Not String.Equals(m_tbActions.GetValueAsString(rowIndex, "ActionTextKey"), data.ActionTextKey) Then
            m_tbActions.SetValue(rowIndex, "ActionTextKey", data.ActionTextKey)
            hasChanges = True
        End If
        If Not String.Equals(m_tbActions.GetValueAsString(rowIndex, "PictureID"), data.PictureId) Then
            m_tbActions.SetValue(rowIndex, "PictureID", data.PictureId)
            hasChanges = True
        End If
        If CByte(m_tbActions.GetValueAsInt32(rowIndex, "ShowInToolbar")) <> data.ShowInToolbar Then
            m_tbActions.SetValue(rowIndex, "ShowInToolbar", data.ShowInToolbar)
            hasChanges = True
        End If
        If CByte(m_tbActions.GetValueAsInt32(rowIndex, "RestrictionStyle")) <> data.SqlRestrictionStyle Then
            m_tbActions.SetValue(rowIndex, "RestrictionStyle", data.SqlRestrictionStyle)
            hasChanges = True
        End If
        If CByte(m_tbActions.GetValueAsInt32(rowIndex, "ItemOpenStyle")) <> data.ItemOpenStyle Then
            m_tbActions.SetValue(rowIndex, "ItemOpenStyle", data.ItemOpenStyle)
            hasChanges = True
        End If
        If CByte(m_tbActions.GetValueAsInt32(rowIndex, "ControlActionAvailability")) <> data.ControlActionAvailability Then
            m_tbActions.SetValue(rowIndex, "ControlActionAvailability", data.ControlActionAvailability)
            hasChanges = True
        End If
        If CByte(m_tbActions.GetValueAsInt32(rowIndex, "GroupStructureType")) <> data.GroupStructureType Then
            m_tbActions.SetValue(rowIndex, "GroupStructureType", data.GroupStructureType)
            hasChanges = True
        End If
        If Not String.Equals(m_tbActions.GetValueAsString(rowIndex, "Parameters"), data.Parameters) Then
            m_tbActions.SetValue(rowIndex, "Parameters", data.Parameters)
            hasChanges = True
        End If
        If Not String.Equals(m_tbActions.GetValueAsString(rowIndex, "RibbonProperties"), data.RibbonProperties) Then
            m_tbActions.SetValue(rowIndex, "RibbonProperties", data.RibbonProperties)
            hasChanges = True
        End If
        If Not String.Equals(m_tbActions.GetValueAsString(rowIndex, "SQLRestriction"), data.SqlRestriction) Then
            m_tbActions.SetValue(rowIndex, "SQLRestriction", data.SqlRestriction)
            hasChanges = True
        End If
        If Not String.Equals(m_tbActions.GetValueAsString(rowIndex, "CustomString"), data.CustomString) Then
            m_tbActions.SetValue(rowIndex, "CustomString", data.CustomString)
            hasChanges = True
        End If
        ' Action_Level is compared as a full Int32, with no narrowing.
        If m_tbActions.GetValueAsInt32(rowIndex, "Action_Level") <> data.Level Then
            m_tbActions.SetValue(rowIndex, "Action_Level", data.Level)
            hasChanges = True
        End If

        ' Or rather than OrElse makes all three calls run even when hasChanges is already True;
        ' short-circuiting would skip writing the later binary columns.
        hasChanges = hasChanges Or UpdateTableValueIfChanged(m_tbActions, data.ChangePropertyValues, rowIndex, "TablePropertyValues")
        hasChanges = hasChanges Or UpdateTableValueIfChanged(m_tbActions, data.DefaultValues, rowIndex, "TableDefaultValues")
        hasChanges = hasChanges Or UpdateTableValueIfChanged(m_tbActions, data.SecurityRoles, rowIndex, "Roles")

        If hasChanges Then
            ' Caption update runs before SaveTable, so anything it writes into m_tbActions is part
            ' of the saved property value.
            UpdateCurrentCaptionsForTable(m_tbActions)
            Properties.Item("TableActions").Value = SaveTable(m_tbActions)
            m_ActionsChanged = True
            If Host IsNot Nothing Then
                Dim tg As Controls.TreeGrid = Host.Control("TGActions")
                Dim currentTable As Table = tg.InnerTable
                ' The same three-step grid reload is used after AddAction: raw reload, level
                ' ordering without the flag, then a normal refresh.
                tg.RefreshDataRaw()
                tg.SetTableLevelOrder(False)
                tg.RefreshData()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Treats newData = Nothing as "leave unchanged" and returns False. Otherwise it compares
    ''' serialized bytes with SequenceEqual, e.g. stored {1,2,3} against new {1,2,3} writes nothing
    ''' and returns False, while {1,2,4} is written and returns True. An empty stored value always
    ''' counts as changed.
    ''' </summary>
    Private Function UpdateTableValueIfChanged(tbActions As Table, newData As Table, rowIndex As Integer, tablePropertyName As String) As Boolean
        If newData Is Nothing Then Return False

        Dim newBytes = newData.GetBytes()
        Dim oldBytes = tbActions.GetValueAsBinary(rowIndex, tablePropertyName)

        ' Update the Table property only in case when content of the given value is changed
        If oldBytes Is Nothing OrElse Not newBytes.SequenceEqual(oldBytes) Then
            tbActions.SetValue(rowIndex, tablePropertyName, newBytes)
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Creates a new action of the specified type at the specified position
    ''' </summary>
    ''' <param name="type">The action type</param>
    ''' <param name="key">The unique identifier of the new action</param>
    ''' <param name="rowOrder">Row ordering; 1 for first row, 2 for the second row etc</param>
    ''' <returns>The new action</returns>
    Public Function CreateAction(type As OblaTec.BW2Browser.Infos.ActionInfo.ActionType, ByVal key As String, ByVal rowOrder As Integer) As IUpdatableActionInfo
        ' Duplicate keys are rejected before the position check.
        If ActionExists(key) Then
            Throw New ArgumentException($"Action with key [{key}] already exists")
        End If

        ' rowOrder is 1-based, and the valid range is 1 to RowCount+1. With 4 actions, 5 appends
        ' after the last one, while 0 or 6 is rejected.
        If rowOrder < 1 OrElse rowOrder > (m_tbActions.RowCount + 1) Then
            Throw New ArgumentException($"{NameOf(rowOrder)} parameter value [{rowOrder}] is greater than actions count [{m_tbActions.RowCount}].")
        End If

        AddAction(type, key, rowOrder)
        ' Returns the action re-read from the table by key, so the caller sees the defaults
        ' AddAction filled in.
        Return GetActionByKey(key)
    End Function

    ''' <summary>
    ''' Inserts at the Action_Order of the current row, pushing that row down. With no current row
    ''' or an empty table it inserts at order 1. The key is a fresh GUID string.
    ''' </summary>
    Private Sub AddAction(ByVal type As OblaTec.BW2Browser.Infos.ActionInfo.ActionType)
        Dim rowOrder As Integer = 1
        If m_tbActions.CurrentRowIndex >= 0 AndAlso m_tbActions.RowCount > 0 Then
            rowOrder = m_tbActions.GetValueAsInt32(m_tbActions.CurrentRowIndex, "Action_Order")
        End If
        AddAction(type, System.Guid.NewGuid.ToString, rowOrder)
    End Sub

    Private Sub AddAction(ByVal type As OblaTec.BW2Browser.Infos.ActionInfo.ActionType, ByVal key As String, ByVal rowOrder As Integer)
        Dim i, newID, tbOrder, mf_level As Integer
        m_ActionsChanged = True

        With m_tbActions
            newID = 0

            ' The new Action_ID is the largest existing ID plus one, so an empty table gives ID 1.
            For i = 0 To m_tbActions.RowCount - 1
                newID = Math.Max(newID, CInt(m_tbActions.GetValue(i, "Action_ID")))
            Next

            ' Captured before Rows.Add so that it becomes the index of the appended row.
            Dim rowCount As Integer = .RowCount
            mf_level = 1
            ' One pass does two jobs. The row just above the insertion point (order rowOrder-1)
            ' supplies the level, one deeper if its Type is 5. Rows at or after rowOrder shift
            ' down by one. Example: orders 1,2,3 and rowOrder 2 give the row at order 1 the level
            ' source, the old rows 2 and 3 become 3 and 4, and the new row takes 2. With rowOrder
            ' 1 no row has order 0, so the level stays 1.
            For i = 0 To rowCount - 1
                tbOrder = .GetValue(i, "Action_Order")
                If tbOrder = rowOrder - 1 Then
                    mf_level = .GetValue(i, "Action_Level")
                    If CInt(.GetValue(i, "Type")) = 5 Then mf_level += 1
                End If
                If tbOrder >= rowOrder Then
                    .SetValue(i, "Action_Order", tbOrder + 1)
                End If
            Next i
            ' The appended row has every column cleared to Nothing first, so columns not set below
            ' stay empty.
            .Rows.Add(1)
            For i = 0 To .Columns.Count - 1
                .SetValue(rowCount, i, Nothing)
            Next i
            .SetValue(rowCount, "Action_Order", rowOrder)
            .SetValue(rowCount, "Action_Level", mf_level)
            .SetValue(rowCount, "Key", key)
            .SetValue(rowCount, "Action_ID", newID + 1)

            .SetValue(rowCount, "Type", type)

            ' Type-specific defaults for caption, picture and toolbar visibility; other types get
            ' none.
            If type = OblaTec.BW2Browser.Infos.ActionInfo.ActionType.AddAttachment Then  'Add Attachment
                .SetValue(rowCount, "CaptionKey", "AddAttachment")
                .SetValue(rowCount, "PictureID", "AddAttachment")
                .SetValue(rowCount, "ShowInToolbar", 1)
            ElseIf type = OblaTec.BW2Browser.Infos.ActionInfo.ActionType.PhoneCall Then 'Phone call
                .SetValue(rowCount, "PictureID", "Phone")
            ElseIf type = OblaTec.BW2Browser.Infos.ActionInfo.ActionType.SendEmail Then 'Mail
                .SetValue(rowCount, "PictureID", "Mail")
            End If

            'Entry Single / Multi select for Tree
            Select Case type
                ' Types not listed in either group get availability 0.
                Case OblaTec.BW2Browser.Infos.ActionInfo.ActionType.CreateItem, OblaTec.BW2Browser.Infos.ActionInfo.ActionType.AddAttachment, OblaTec.BW2Browser.Infos.ActionInfo.ActionType.PhoneCall, OblaTec.BW2Browser.Infos.ActionInfo.ActionType.SendEmail
                    .SetValue(rowCount, "ControlActionAvailability", OblaTec.BW2Browser.Infos.ActionInfo.ControlActionAvailability.SingleSelect)
                Case OblaTec.BW2Browser.Infos.ActionInfo.ActionType.Method, OblaTec.BW2Browser.Infos.ActionInfo.ActionType.PropertyChange, OblaTec.BW2Browser.Infos.ActionInfo.ActionType.MenuStructure, OblaTec.BW2Browser.Infos.ActionInfo.ActionType.Separator
                    .SetValue(rowCount, "ControlActionAvailability", OblaTec.BW2Browser.Infos.ActionInfo.ControlActionAvailability.MultipleSelect)
                Case Else
                    .SetValue(rowCount, "ControlActionAvailability", 0)
            End Select

            'Entry Substructure / Inline/3 for Grid
            Select Case type
                ' Any type not named here gets the Inline group structure.
                Case OblaTec.BW2Browser.Infos.ActionInfo.ActionType.CreateItem, OblaTec.BW2Browser.Infos.ActionInfo.ActionType.PhoneCall, OblaTec.BW2Browser.Infos.ActionInfo.ActionType.SendEmail
                    .SetValue(rowCount, "GroupStructureType", OblaTec.BW2Browser.Infos.ActionInfo.GroupStructureType.SubStructureOrInline3)
                Case OblaTec.BW2Browser.Infos.ActionInfo.ActionType.MenuStructure
                    .SetValue(rowCount, "GroupStructureType", OblaTec.BW2Browser.Infos.ActionInfo.GroupStructureType.SubStructure)
                Case Else
                    .SetValue(rowCount, "GroupStructureType", OblaTec.BW2Browser.Infos.ActionInfo.GroupStructureType.Inline)
            End Select

            ' Making the new row current means a following parameterless AddAction inserts at its
            ' position.
            .CurrentRowIndex = rowCount
        End With

        ' Unlike UpdateAction, captions, saving and the grid reload run unconditionally after an
        ' insert.
        UpdateCurrentCaptionsForTable(m_tbActions)
        Properties.Item("TableActions").Value = SaveTable(m_tbActions)

        If Host IsNot Nothing Then
            Dim tg As Controls.TreeGrid = Host.Control("TGActions")
            Dim currentTable As Table = tg.InnerTable
            tg.RefreshDataRaw()
            tg.SetTableLevelOrder(False)
            tg.RefreshData()
        End If
    End Sub

    ''' <summary>
    ''' Opens the action editor on m_tbActions, but only when CurrentRowIndex points at an existing
    ''' row. A Button value of 1 refreshes the grid and re-saves "TableActions". Grid errors are
    ''' traced rather than rethrown, so the save still happens.
    ''' </summary>
    Private Sub OpenAction()
        m_ActionsChanged = True
        Dim BI As BusinessItem
        BI = CreateItem("404428f3-a172-4106-bcbe-6e986d9ae8b2", False)
        DirectCast(BI, ActionItem).Table = m_tbActions

        If m_tbActions.CurrentRowIndex >= 0 AndAlso m_tbActions.CurrentRowIndex < m_tbActions.RowCount Then

            BI.ShowDialog()

            If CInt(BI.Properties("Button").Value) = 1 Then
                If Host IsNot Nothing Then
                    Try
                        Dim TG As Controls.TreeGrid = Host.Control("TGActions")
                        TG.RefreshData()
                        TG.Refresh()
                    Catch ex As Exception
                        Portal.m_Trace.BW2Trace(ex, Me)
                    End Try
                End If
                Properties.Item("TableActions").Value = SaveTable(m_tbActions)
            End If

            BI.Close()
        End If
    End Sub

#End Region

#Region "NewMethodToActualRelease"

    ''' <summary>
    ''' The public entry point always asks for existence checking.
    ''' </summary>
    Public Sub AddToGroups(businessObjectGroupIds As IEnumerable(Of Long))
        AddToGroups(businessObjectGroupIds, True)
    End Sub

    Private Sub AddToGroups(businessObjectGroupIds As IEnumerable(Of Long), checkExistence As Boolean)
        For Each CGid As Long In businessObjectGroupIds
            AddToGroup(CGid, checkExistence)
        Next
        ' Group bytes are written once, after every ID has been processed.
        Properties.Item("TableContentGroups").Value = m_tbBusinessObjectGroups.GetBytes
    End Sub

    ''' <summary>
    ''' Removes this business object from the group with the given ID (see the GUID form below).
    ''' </summary>
    Public Sub RemoveFromGroup(businessObjectGroupId As Long)
        ' Translates the numeric group ID into its GUID through the configuration lookup, then
        ' removes by GUID.
        RemoveFromGroup(Portal.ConfigurationInfo.BusinessObjectGroupInfos(businessObjectGroupId).GUID)
    End Sub

    Private Sub RemoveFromGroup(businessObjectGroupGuid As String)
        ' An unknown GUID raises ArgumentException carrying the parameter name.
        If Not Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(businessObjectGroupGuid) Then
            Throw New ArgumentException(NameOf(businessObjectGroupGuid))
        End If
        Dim rowIndex As Integer = -1
        ' The comparison ignores case and the loop does not stop early, so if the GUID appears
        ' more than once the last matching row is the one deleted.
        For i As Integer = 0 To m_tbBusinessObjectGroups.RowCount - 1
            If String.Equals(businessObjectGroupGuid, m_tbBusinessObjectGroups.GetValueAsString(i, "CG_GUID"), StringComparison.InvariantCultureIgnoreCase) Then
                rowIndex = i
            End If
        Next
        ' A known group the object is not in raises InvalidOperationException, and the table is
        ' left unchanged.
        If rowIndex = -1 Then
            Throw New InvalidOperationException("This object is not a member of this group.")
        End If
        m_tbBusinessObjectGroups.DeleteRow(rowIndex)
        Properties.Item("TableContentGroups").Value = m_tbBusinessObjectGroups.GetBytes
    End Sub


    ''' <summary>
    ''' Shows a browse dialog and returns the selected ID_Value. Button values 0 and 2 both yield 0,
    ''' so callers treat 0 as "nothing chosen".
    ''' </summary>
    Private Function BrowseCG() As Long
        Dim BI As BrowseItem
        Dim ReturnValue As Integer
        Dim GuidList As String = ""

        BI = CreateBrowseItem()
        BI.SetBrowseGUID("957f6f11-c47e-4237-aab4-8cf31318fd22", "", "", GuidList)
        BI.ShowDialog()

        ReturnValue = BI.Properties("Button").Value
        Dim IDs As Long = BI.Properties("ID_Value").Value

        BI.Close()
        If ReturnValue = 0 Then
            IDs = 0
        ElseIf ReturnValue = 2 Then
            IDs = 0
        End If

        Return IDs
    End Function
#End Region

#Region "Open member"

    ''' <summary>
    ''' Edits the current stream-property row in a dialog flagged as stream mode. The dialog's
    ''' ReturnValue is converted to Boolean as the result.
    ''' </summary>
    Private Function OpenStreamProperty() As Boolean
        Dim EditPropertyItem As EditPropertyItem
        Dim lRow As Integer

        If m_tbStreamProperties.CurrentRowIndex >= 0 AndAlso m_tbStreamProperties.CurrentRowIndex <= m_tbStreamProperties.RowCount - 1 Then

            lRow = m_tbStreamProperties.CurrentRowIndex

            EditPropertyItem = CreateItem("5554f8dc-8dbd-461f-b7b1-3be1387d5610", False)
            EditPropertyItem.IsStreamProp = True
            EditPropertyItem.Table = m_tbStreamProperties
            EditPropertyItem.ShowDialog()
            Return EditPropertyItem.Properties.Item("ReturnValue").Value
        End If
    End Function

    ''' <summary>
    ''' Same dialog as for stream properties, but on m_tbProperties with no mode flag set.
    ''' </summary>
    Private Function OpenProperty() As Boolean

        Dim lRow As Integer
        Dim EditPropertyItem As EditPropertyItem

        If m_tbProperties.CurrentRowIndex >= 0 AndAlso m_tbProperties.CurrentRowIndex <= m_tbProperties.RowCount - 1 Then

            lRow = m_tbProperties.CurrentRowIndex

            EditPropertyItem = CreateItem("5554f8dc-8dbd-461f-b7b1-3be1387d5610", False)
            EditPropertyItem.Table = m_tbProperties
            EditPropertyItem.ShowDialog()
            Return EditPropertyItem.Properties.Item("ReturnValue").Value
        End If
    End Function

    ''' <summary>
    ''' Calculated properties set IsCalcProp and disable close-after-hide before the dialog is
    ''' shown.
    ''' </summary>
    Private Function OpenCalculatedProperty() As Boolean

        Dim lRow As Integer
        Dim EditPropertyItem As EditPropertyItem

        If m_tbCalculatedProperties.CurrentRowIndex >= 0 AndAlso m_tbCalculatedProperties.CurrentRowIndex <= m_tbCalculatedProperties.RowCount - 1 Then

            lRow = m_tbCalculatedProperties.CurrentRowIndex

            EditPropertyItem = CreateItem("5554f8dc-8dbd-461f-b7b1-3be1387d5610", False)
            EditPropertyItem.IsCalcProp = True
            EditPropertyItem.Table = m_tbCalculatedProperties
            EditPropertyItem.m_CloseAfterHide = False
            EditPropertyItem.ShowDialog()
            Return EditPropertyItem.Properties.Item("ReturnValue").Value
        End If
    End Function

#End Region

#Region "Toolkit Binary functions (Short,Integer,Char,Bool,etc."


    ''' <summary>
    ''' Decimal.GetBits yields the low, middle and high 32-bit words of the 96-bit integer, then a
    ''' flags word holding sign and scale. These are written in that order as 16 bytes. Example: 1.5
    ''' gives {15, 0, 0, 65536}, where 65536 encodes scale 1.
    ''' </summary>
    Private Sub WriteDecimal(ByVal bw As System.IO.BinaryWriter, ByVal Value As Decimal)
        Dim Decimals(3) As Integer

        Decimals = Decimal.GetBits(Value)
        bw.Write(Decimals(0))
        bw.Write(Decimals(1))
        bw.Write(Decimals(2))
        bw.Write(Decimals(3))
    End Sub

    ''' <summary>
    ''' Reads the four words in the order WriteDecimal wrote them and rebuilds the value exactly.
    ''' The Decimal constructor raises ArgumentException if the flags word is invalid.
    ''' </summary>
    Private Function ReadDecimal(ByVal br As System.IO.BinaryReader) As Decimal
        Dim Decimals(3) As Integer

        Decimals(0) = br.ReadInt32
        Decimals(1) = br.ReadInt32
        Decimals(2) = br.ReadInt32
        Decimals(3) = br.ReadInt32
        Return New Decimal(Decimals)
    End Function

#End Region

End Class
End Namespace
