' Handles in-place cell editing and the expand/collapse state of the tree grid. StartEdit checks
' the current cell, calls SetEditProperty to resolve the business property through the
' BeforeEditCell event, object info, permissions and the editing method, then fills that property
' from the table and lays an InputControl over the cell. AdjustEditCell keeps that control placed
' or hidden while the grid scrolls. StopEdit raises BeforeStopEdit and AfterEditCell, writes a
' changed value to the edit item and the table, recalculates from the topmost parent row, then
' disposes the control and refocuses the grid. All of these share m_EditProp, m_EditBItem,
' m_EditControl, m_Editing, m_DrawEditCell, m_CellRow and m_CellHeader, while the collapse
' routines set default expansion and recount collapsed nodes.
Imports System.Drawing
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports Nortavex.ObjectModel
Imports Nortavex.Shared
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Controls.Grid
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos

Namespace Controls
Partial Public Class TreeGrid
    Inherits Forms.Control
    Implements Forms.IScrollable, IFilterable, Infos.IUpdatableGridInfo

#Region "Methods"

    ''' <summary>
    ''' Resolves m_EditProp for the current column in a fixed order. A property on an already open
    ''' m_EditBItem wins. Next, when Bitem is given, the property instance comes from that item.
    ''' Otherwise a new unattached BusinessProperty is built from the normal or stream property
    ''' info. If neither info collection has the name, SetEditItemStreamProperty handles it.
    ''' </summary>
    Private Sub SetEditPropertyInner(Bitem As BusinessItem, BOInfo As BusinessObjectInfo, BOID As Long)
        Dim SetItemValue As Boolean = True
        Dim BPInfo As PropertyInfo = Nothing
        Dim EditPropertyName As String = GetEditPropertyName(BOInfo, BOID)
        ' Reusing the open item's own instance means the edit writes straight into that item
        ' rather than into a detached copy.
        If m_EditBItem IsNot Nothing Then
            If m_EditBItem.Properties.Exists(EditPropertyName) Then
                m_EditProp = m_EditBItem.Properties(EditPropertyName)
                Exit Sub
            End If
        End If

        If BOInfo.PropertyInfos.KeyExists(EditPropertyName) Then
            If Bitem Is Nothing Then
                BPInfo = BOInfo.PropertyInfos.Item(EditPropertyName)
            Else
                m_EditProp = Bitem.Properties.Item(EditPropertyName)
                ' False here marks that m_EditProp already came from the item, so nothing is
                ' created at the end.
                SetItemValue = False
            End If
        Else
            ' Stream properties are searched only when the name is not a normal property. The item
            ' lookup then uses the info's m_Name rather than EditPropertyName.
            If BOInfo.StreamPropertyInfos.KeyExists(EditPropertyName) Then
                BPInfo = BOInfo.StreamPropertyInfos.Item(EditPropertyName)
                If Bitem IsNot Nothing Then
                    m_EditProp = Bitem.Properties.Item(BPInfo.m_Name)
                    SetItemValue = False
                End If
            End If
        End If

        ' With Bitem Nothing and no matching info in either collection, BPInfo is still Nothing
        ' here, so the name goes to the stream fallback.
        If SetItemValue Then
            If BPInfo Is Nothing Then
                SetEditItemStreamProperty(EditPropertyName)
            Else
                m_EditProp = New BusinessProperty(BPInfo, m_Portal, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Prepares the edit for the current cell. It reads the row's ID and BOID and lets a
    ''' BeforeEditCell handler override them or supply the property. It closes an edit item that
    ''' belongs to another record, then checks the edit permission and resolves the property
    ''' according to m_EditingMethod. Any failure ends in StopEdit(True).
    ''' </summary>
    Private Sub SetEditProperty()
        ' The table's current row must be the cell's row before values are read; UpdateCellRow
        ' realigns them.
        If m_CellRow.m_Node.DataLink <> m_Table.CurrentRowIndex Then
            UpdateCellRow()
        End If

        Dim RowIndex As Integer = m_CellRow.m_Node.DataLink
        Dim EditPropertyAlreadySet As Boolean = False
        Dim tmpID As Long = 0
        Dim tmpBOID As Long = 0
        ' ID and BOID are read only when both columns exist and the row index is in range.
        ' Otherwise both stay 0, which the OnDemand branch uses to pick the default object info.
        If m_IDColumn <> "" Then
            If m_Table.Columns(m_IDColumn) Then
                If m_Table.Columns(m_BOIDColumn) Then
                    If RowIndex >= 0 AndAlso RowIndex < m_Table.RowCount Then
                        tmpBOID = CLng(m_Table.GetValue(RowIndex, m_BOIDColumn))
                        tmpID = CLng(m_Table.GetValue(RowIndex, m_IDColumn))
                    End If
                End If
            End If
        End If

        Dim EditCellEvent As New BeforeEditCell()
        EditCellEvent.ID = tmpID
        EditCellEvent.BOID = tmpBOID
        EditCellEvent.RowIndex = RowIndex
        EditCellEvent.ColumnIndex = m_CellHeader.m_FieldIndex
        EditCellEvent.ColumnName = m_CellHeader.FieldName
        Container.RaiseControlEvent(Me, EditCellEvent)
        ' A handled event replaces ID and BOID and takes its EditProperty as is, even Nothing. The
        ' lookup below is then skipped, and StartEdit sees the Nothing and stops or moves on.
        If EditCellEvent.Handled Then
            tmpID = EditCellEvent.ID
            tmpBOID = EditCellEvent.BOID
            m_EditProp = EditCellEvent.EditProperty
            EditPropertyAlreadySet = True
        End If

        m_EditID = tmpID
        ' Closing an item that belongs to another ID keeps SetEditPropertyInner from returning a
        ' property of the wrong record.
        If m_EditBItem IsNot Nothing Then
            If m_EditBItem.ID <> m_EditID Then
                CloseEditBItem()
            End If
        End If

        Select Case m_EditingMethod
            Case EditingMethod.OnDemand
                Dim BOInfo As BusinessObjectInfo = Nothing
                ' The default info is used only for BOID 0 with no handler-supplied property.
                ' Every other case, including a handler-set property with BOID 0, looks the BOID
                ' up in the configuration.
                If (tmpBOID = 0) AndAlso (Not EditPropertyAlreadySet) AndAlso (TypeOf DefaultBusinessObjectInfo Is BusinessObjectInfo) Then
                    BOInfo = DirectCast(DefaultBusinessObjectInfo, BusinessObjectInfo)
                Else
                    ' An unknown BOID makes the lookup throw, and the edit is cancelled quietly.
                    Try
                        BOInfo = m_Portal.ConfigurationInfo.BusinessObjectInfos.Item(tmpBOID)
                    Catch
                        StopEdit(True)
                        Exit Sub
                    End Try
                End If

                ' Edit permission is checked against the object's security group and the record
                ' ID. A denial ends the edit before any property is resolved.
                If Not m_Portal.User.HasPermission(BOInfo.SecurityGroupGUID, Nortavex.ObjectModel.ItemPermission.Edit, BOInfo, m_EditID, Container.ControlDataProvider) Then
                    StopEdit(True)
                    Exit Sub
                End If

                If Not EditPropertyAlreadySet Then
                    SetEditPropertyInner(Nothing, BOInfo, tmpBOID)
                End If

            Case EditingMethod.AlwaysOpen
                If m_EditBItem Is Nothing Then
                    OpenEditBItem()
                    If m_EditBItem Is Nothing Then
                        StopEdit(True)
                        Exit Sub
                    End If
                End If

                If Not m_Portal.User.HasPermission(m_EditBItem.BusinessObject.SecurityGroupGUID, Nortavex.ObjectModel.ItemPermission.Edit, m_EditBItem.BusinessObject, m_EditID, Container.ControlDataProvider) Then
                    StopEdit(True)
                    Exit Sub
                End If
                ' A handler-supplied property is still subject to the permission check above
                ' before it is kept.
                If EditPropertyAlreadySet Then
                    Exit Sub
                End If

                SetEditPropertyInner(m_EditBItem, m_EditBItem.BusinessObject, 0)
        End Select
    End Sub

    ''' <summary>
    ''' Begins editing the current cell. WasNext and WasPrevious mean the edit was reached by column
    ''' navigation, so a cell that cannot be edited is skipped in the same direction. F2Clicked
    ''' moves forward in the same way. A non-Nothing OldValue starts the property as already
    ''' changed.
    ''' </summary>
    Private Sub StartEdit(WasNext As Boolean, WasPrevious As Boolean, Optional OldValue As Object = Nothing, Optional F2Clicked As Boolean = False)
        If m_CellRow Is Nothing Then Exit Sub
        If m_CellHeader Is Nothing Then Exit Sub
        If Not Container.ControlDataProvider.Enabled Then Exit Sub

        ' Set early so later calls see an edit in progress; each skip path below resets it or
        ' calls StopEdit.
        m_Editing = True

        AssertCellVisible(m_CellRow, m_CellHeader)
        ' In hierarchical style a calculated column is not editable on rows that have children,
        ' because those cells hold derived values.
        If m_Style = StyleTypes.Hierarchical AndAlso m_CellHeader.ToCalculate AndAlso m_CellRow.m_Node.ChildCount > 0 Then
            m_Editing = False
            If WasNext Then
                ToNextColumn()
                Exit Sub
            ElseIf WasPrevious Then
                ToPreviousColumn()
                Exit Sub
            ElseIf F2Clicked Then
                ToNextColumn()
                Exit Sub
            Else
                Exit Sub
            End If
        End If

        Dim ValueFormat As String
        Dim Translation As String
        ' With no default info and no BOID column, no object info could be resolved, so the edit
        ' is cancelled up front.
        If DefaultBusinessObjectInfo Is Nothing AndAlso m_BOIDColumn.Trim() = "" Then
            StopEdit(True)
            Exit Sub
        End If

        SetEditProperty()

        ' Unlike the read-only case below, F2 without navigation here stops the edit rather than
        ' moving on.
        If m_EditProp Is Nothing Then
            If WasNext Then
                ToNextColumn()
                Exit Sub
            ElseIf WasPrevious Then
                ToPreviousColumn()
                Exit Sub
            Else
                StopEdit(True)
                Exit Sub
            End If
        End If

        If m_EditProp.ReadOnly Then
            m_EditProp = Nothing
            m_Editing = False
            If WasNext Then
                ToNextColumn()
                Exit Sub
            ElseIf WasPrevious Then
                ToPreviousColumn()
                Exit Sub
            ElseIf F2Clicked Then
                ToNextColumn()
                Exit Sub
            Else
                Exit Sub
            End If
        End If

        ' ID and GUID values are read by field name and other types by field index. A date equal
        ' to the default Date value (what CDate compares against Nothing) is stored as Nothing, so
        ' the editor shows an empty field.
        If (m_EditProp.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tID) OrElse _
            (m_EditProp.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tGUID) Then
            m_EditProp.Value = m_Table.GetValue(m_CellRow.m_Node.DataLink, m_CellHeader.FieldName)
        ElseIf m_EditProp.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tDate Then
            If CDate(m_Table.GetValue(m_CellRow.m_Node.DataLink, m_CellHeader.m_FieldIndex)) = Nothing Then
                m_EditProp.Value = Nothing
            Else
                m_EditProp.Value = m_Table.GetValue(m_CellRow.m_Node.DataLink, m_CellHeader.m_FieldIndex)
            End If
        Else
            m_EditProp.Value = m_Table.GetValue(m_CellRow.m_Node.DataLink, m_CellHeader.m_FieldIndex)
        End If
        ' Without OldValue the freshly loaded value counts as unchanged. With it, the property is
        ' flagged changed and remembers OldValue as original, so StopEdit saves even if the user
        ' types nothing more.
        If OldValue Is Nothing Then
            m_EditProp.m_Changed = False
        Else
            m_EditProp.m_Changed = True
            m_EditProp.m_OriginalValue = OldValue
            m_EditProp.m_OldValue = OldValue
        End If

        Translation = m_EditProp.Name
        ValueFormat = m_CellHeader.ValueFormat(False)
        ' Boolean editors get no value format, whatever the column defines.
        If m_EditProp.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean Then ValueFormat = ""
        m_EditColumnFound = True

        ' A new InputControl is created for every edit and disposed in StopEdit, so m_EditControl
        ' is non-Nothing only while an edit is open.
        m_EditControl = DirectCast(m_App.Controls.CreateInstance("InputControl", Me), InputControl)
        m_EditControl.Visible = False
        m_EditControl.m_BaseLeftOffset = 0
        m_EditControl.RepaintLeftOver = False
        ' Picture cells backed by byte arrays get no upper offset and the Focus background colour;
        ' all other cells are offset by one pixel.
        If m_CellHeader.m_DataType = BW2Global.DataTypeEnum.tByteArray AndAlso m_CellHeader.m_PictureBehaviour <> PictureBehaviour.none Then
            m_EditControl.m_BaseUpperOffset = 0
            m_EditControl.BackgroundColor = m_App.CurrentStyle.Colors.GetColor("Focus")
        Else
            m_EditControl.m_BaseUpperOffset = 1
        End If
        m_EditControl.Alignment = m_CellHeader.m_Alignment
        m_EditControl.m_IsGridEdit = True
        m_EditControl.TabStop = False
        m_EditControl.Translation = Translation
        m_EditControl.ValueFormat = ValueFormat
        If m_EditProp.ListItems IsNot Nothing Then
            m_EditControl.ListAsDropDown = True
        End If

        ' The property is bound before the caption width and rectangle are set, and the grid is
        ' refreshed with m_DrawEditCell on before the control becomes visible and takes focus.
        m_EditControl.SetProperty(m_EditProp)
        m_EditControl.CaptionWidth = 0
        m_EditControl.Rect = GetInputRectangle()
        m_DrawEditCell = True
        Refresh()
        m_EditControl.Visible = True
        m_EditControl.SetFocus()

        ' For a mouse-started edit on a property without a browse GUID, the caret goes to the
        ' click position relative to the control. For example, a click at X 140 on a control whose
        ' left edge is 100 selects position 40.
        If m_EditProp.BrowseGUID = "" Then
            If Not WasNext AndAlso Not WasPrevious Then
                m_EditControl.SelectXPosition(m_ClickedX - m_EditControl.Rect.Left)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ends the current edit. Unless the cell was lost, it raises BeforeStopEdit and saves a
    ''' changed property through the edit item and the table. It then always disposes the editor,
    ''' clears m_EditProp and refocuses the grid. Errors while saving are traced and never escape,
    ''' so the cleanup always runs.
    ''' </summary>
    Public Sub StopEdit(Optional ByVal DoRefresh As Boolean = True)
        m_Editing = False
        m_DrawEditCell = False
        If m_EditControl IsNot Nothing Then
            If m_EditControl.Active Then
                m_EditControl.Active = False
            End If
            ' An invalid value seen by the editor is kept on the grid in m_WasInvalidEditValue
            ' after the control is gone.
            If m_EditControl IsNot Nothing Then
                If m_EditControl.m_WasInvalidValue Then
                    m_WasInvalidEditValue = True
                End If
            End If
        End If

        ' Without a cell row or header there is nowhere to write the value back, so the item is
        ' closed and saving is skipped.
        If m_EditProp IsNot Nothing Then
            If (m_CellRow Is Nothing) OrElse (m_CellHeader Is Nothing) Then
                CloseEditBItem()
                GoTo TermineStopEdit
            End If
        End If

        If m_EditProp IsNot Nothing Then
            Dim RowIndex As Integer = m_CellRow.m_Node.DataLink
            Dim tmpID As Long = 0
            Dim tmpBOID As Long = 0
            If m_IDColumn <> "" Then
                If m_Table.Columns(m_IDColumn) Then
                    If m_Table.Columns(m_BOIDColumn) Then
                        If RowIndex >= 0 AndAlso RowIndex < m_Table.RowCount Then
                            tmpBOID = CLng(m_Table.GetValue(RowIndex, m_BOIDColumn))
                            tmpID = CLng(m_Table.GetValue(RowIndex, m_IDColumn))
                        End If
                    End If
                End If
            End If
            ' A handler may replace the property that will be saved; the ID and BOID it returns
            ' are not used afterwards.
            Dim EditCellEvent As New BeforeStopEdit()
            EditCellEvent.ID = tmpID
            EditCellEvent.BOID = tmpBOID
            EditCellEvent.RowIndex = RowIndex
            EditCellEvent.ColumnIndex = m_CellHeader.m_FieldIndex
            EditCellEvent.EditProperty = m_EditProp
            Container.RaiseControlEvent(Me, EditCellEvent)
            If EditCellEvent.Handled Then
                tmpID = EditCellEvent.ID
                tmpBOID = EditCellEvent.BOID
                m_EditProp = EditCellEvent.EditProperty
            End If
        End If

        Try
            ' Only a changed property is saved. If the open item belongs to another record it is
            ' reopened for m_EditID, unless m_IgnoreCloseEditItem is set.
            If (m_EditProp IsNot Nothing) AndAlso (m_EditProp.m_Changed) Then
                If m_EditBItem IsNot Nothing Then
                    If (m_EditBItem.ID <> m_EditID) AndAlso (Not m_IgnoreCloseEditItem) Then
                        CloseEditBItem()
                        OpenEditBItem()
                    End If
                Else
                    OpenEditBItem()
                End If
                If m_EditBItem IsNot Nothing Then
                    ' A locked or read-only item is not written. The user gets a balloon and the
                    ' item is closed, unless m_IgnoreCloseEditItem is set.
                    If (Not m_EditBItem.Locked) AndAlso Not m_EditBItem.ReadOnly Then
                        Dim RowIndex As Integer
                        Dim ColumnIndex As Integer
                        Dim Changed As Boolean = False
                        RowIndex = m_CellRow.m_Node.DataLink
                        ColumnIndex = m_CellHeader.m_FieldIndex
                        Dim EditCellEvent As New AfterEditCell()
                        EditCellEvent.RowIndex = RowIndex
                        EditCellEvent.ColumnIndex = ColumnIndex
                        EditCellEvent.EditItem = m_EditBItem
                        EditCellEvent.EditProperty = m_EditProp
                        Container.RaiseControlEvent(Me, EditCellEvent)
                        ' A handled AfterEditCell means the handler applied the change itself, so
                        ' the grid only recalculates below.
                        If EditCellEvent.Handled Then
                            Changed = True
                        Else
                            ' Comparisons use Is, so they compare references. If the item's value
                            ' and the edited value are the same object, the table cell is compared
                            ' next, by name for ID and GUID or by index otherwise. A difference
                            ' writes the value to both the item and the table.
                            Changed = Not (m_EditBItem.Properties.Item(m_EditProp.Name).Value Is m_EditProp.Value)
                            If Not Changed Then
                                Dim oldValue As Object = Nothing

                                If (m_EditProp.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tID) OrElse _
                                    (m_EditProp.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tGUID) Then
                                    oldValue = m_Table.GetValue(RowIndex, m_CellHeader.FieldName)
                                Else
                                    oldValue = m_Table.GetValue(RowIndex, ColumnIndex)
                                End If

                                Changed = Not (m_EditProp.Value Is oldValue)
                            End If
                            If Changed Then
                                m_EditBItem.Properties.Item(m_EditProp.Name).Value = m_EditProp.Value
                                If (m_EditProp.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tID) OrElse _
                                    (m_EditProp.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tGUID) Then
                                    m_Table.SetValue(RowIndex, m_CellHeader.FieldName, m_EditProp.Value)
                                Else
                                    m_Table.SetValue(RowIndex, ColumnIndex, m_EditProp.Value)
                                End If
                            End If
                        End If

                        ' Walks up ParentIndex to the topmost parent below index 0. For example,
                        ' parent 5 whose parent is 2 whose parent is 0 ends with ParentIndex 2.
                        ' SetLocalValues then runs on that node, or on node 0 when no such parent
                        ' exists.
                        If Changed Then
                            Dim ParentIndex As Integer
                            Dim OldParentIndex As Integer

                            ParentIndex = m_CellRow.m_Node.ParentIndex
                            OldParentIndex = ParentIndex
                            Do While (OldParentIndex >= 1) AndAlso (OldParentIndex < m_RowNodes.Count)
                                OldParentIndex = m_RowNodes.Item(OldParentIndex).ParentIndex
                                If (OldParentIndex > 0) AndAlso (OldParentIndex < m_RowNodes.Count) Then
                                    ParentIndex = OldParentIndex
                                End If
                            Loop

                            If ParentIndex > 0 AndAlso ParentIndex < m_RowNodes.Count Then
                                SetLocalValues(m_RowNodes.Item(ParentIndex))
                            Else
                                SetLocalValues(m_RowNodes.Item(0))
                            End If
                        End If
                    Else
                        If (Not m_IgnoreCloseEditItem) Then
                            If m_EditBItem.Locked Then
                                BalloonBox(GetCaptionByKey("ItemLocked") & vbCrLf & GetCaptionByKey("BW2CouldNotSaveItem"), GetCaptionByKey("ItemLockedByTitle"), "msgbox2", Nothing, Nothing)
                            ElseIf m_EditBItem.ReadOnly Then
                                BalloonBox(GetCaptionByKey("ItemReadOnly") & vbCrLf & GetCaptionByKey("BW2CouldNotSaveItem"), GetCaptionByKey("ItemReadOnlyByTitle"), "msgbox2", Nothing, Nothing)
                            End If
                            CloseEditBItem()
                        End If
                    End If
                End If
            End If
        Catch ex As BW2InvalidDataException
            If ex.DisplayText = "BW2UniqueConstraintViolation" Then
                BalloonBox(GetCaptionByKey("BW2UniqueConstraintViolation") & vbCrLf & GetCaptionByKey("BW2ValueWillNotBeSaved"), GetCaptionByKey("BW2PropertyInvalidValueTitle"), "msgbox2", Nothing, Nothing)
            End If
            TraceError(ex)
        Catch ex As Exception
            TraceError(ex)
        End Try

' Reached both after saving and from the lost-cell GoTo, so the editor is always disposed.
TermineStopEdit:
        If m_EditControl IsNot Nothing Then
            m_LastCanReceiveFocus = True
            m_EditControl.Dispose()
            m_EditControl = Nothing
        End If
        m_EditProp = Nothing
        Try
            ' The flag suppresses local search focus handling during SetFocus; Finally clears it
            ' even if SetFocus throws.
            m_IgnoreSetLocalSearchFocus = True
            SetFocus()
        Finally
            m_IgnoreSetLocalSearchFocus = False
        End Try

        If DoRefresh Then
            Refresh()
        End If
    End Sub

    Public ReadOnly Property IsEditing() As Boolean
        Get
            Return m_Editing
        End Get
    End Property

    ''' <summary>
    ''' Hit-tests a click against the picture drawn in a true/false, translate or byte-array cell.
    ''' On a hit it toggles the table value in place and returns the value from before the toggle.
    ''' It returns Nothing for other columns, when no picture is drawn, or when the click misses.
    ''' </summary>
    Private Function SetLocalTrueFalseValue(ByVal X As Integer, ByVal Y As Integer) As Object
        Dim ValueInDB As Object = Nothing
        Dim PicRect As Rectangle
        Dim BOInfo As BusinessObjectInfo
        Dim Pic As Bitmap
        Dim Left As Integer
        Dim Top As Integer
        If (m_CellHeader.m_DataType <> BW2Global.DataTypeEnum.tByteArray) AndAlso (m_CellHeader.m_PictureBehaviour <> PictureBehaviour.TrueFalse) AndAlso (m_CellHeader.m_PictureBehaviour <> PictureBehaviour.Translate) Then
            Return ValueInDB
        End If

        ' The BOID lookup realigns the cell row with the table's current row first, the same way
        ' SetEditProperty does.
        If m_Table.Columns(m_BOIDColumn) Then
            Dim RowIndex As Integer
            Dim BOID As Long

            RowIndex = m_CellRow.m_Node.DataLink
            If (RowIndex >= 0) AndAlso (RowIndex < m_Table.RowCount) Then
                If RowIndex <> m_Table.CurrentRowIndex Then
                    UpdateCellRow()
                    RowIndex = m_CellRow.m_Node.DataLink
                End If
                BOID = CLng(m_Table.GetValue(RowIndex, m_BOIDColumn))
                BOInfo = m_Portal.ConfigurationInfo.BusinessObjectInfos.Item(BOID)
            End If
        End If

        PicRect = New Rectangle(m_CellHeader.m_Rect.Left, m_CellRow.m_Rect.Top, m_CellHeader.m_Rect.Width, m_CellRow.m_Rect.Height)
        Pic = GetPicture(m_CellHeader, m_CellRow)

        If Pic Is Nothing Then
            Return Nothing
        End If

        Left = PicRect.Left
        Top = PicRect.Top

        Select Case m_CellHeader.m_Alignment
            Case TextAlignment.Center
                ' The picture's left edge follows the column alignment. For a cell 100 wide with a
                ' 16-wide picture, centre adds 42 and right adds 84; left adds nothing.
                Left += CInt((PicRect.Width / 2) - (Pic.Width / 2))
            Case TextAlignment.Right
                Left += PicRect.Width - Pic.Width
        End Select

        ' The bounds are strict, so a click on the picture's edge pixels counts as a miss.
        If (X > Left) AndAlso (X < (Left + Pic.Width)) AndAlso (Y > Top) AndAlso (Y < (Top + Pic.Height)) Then
            ValueInDB = m_Table.GetValue(m_CellRow.m_Node.DataLink, m_CellHeader.m_FieldIndex)
            If m_CellHeader.m_DataType = BW2Global.DataTypeEnum.tByteArray Then
                ' Byte-array cells store the negation of the value's Boolean conversion.
                m_Table.SetValue(m_CellRow.m_Node.DataLink, m_CellHeader.m_FieldIndex, Not CBool(ValueInDB))
            Else
                If ValueInDB IsNot Nothing Then
                    If IsNumeric(ValueInDB) Then
                        ' Numeric cells use 0 as one state and any other value as the other; the
                        ' toggle writes -1 or 0.
                        If CInt(ValueInDB) = 0 Then
                            m_Table.SetValue(m_CellRow.m_Node.DataLink, m_CellHeader.m_FieldIndex, CInt(-1))
                        Else
                            m_Table.SetValue(m_CellRow.m_Node.DataLink, m_CellHeader.m_FieldIndex, CInt(0))
                        End If
                    Else
                        ' Text values are toggled only when they read "true" or "false", ignoring
                        ' case and surrounding spaces; any other text is left unchanged.
                        Dim OldValue As String
                        OldValue = CStr(ValueInDB).ToLower(Globalization.CultureInfo.InvariantCulture).Trim()
                        If (OldValue = "false") OrElse (OldValue = "true") Then
                            If OldValue = "false" Then
                                m_Table.SetValue(m_CellRow.m_Node.DataLink, m_CellHeader.m_FieldIndex, CStr(True))
                            Else
                                m_Table.SetValue(m_CellRow.m_Node.DataLink, m_CellHeader.m_FieldIndex, CStr(False))
                            End If
                        End If
                    End If
                End If
            End If
        End If

        Return ValueInDB
    End Function

    ''' <summary>
    ''' Does the same picture hit-test as SetLocalTrueFalseValue but writes nothing. On a hit it
    ''' returns the toggled value: the negated Boolean, -1 or 0 for numbers, or "True"/"False" text.
    ''' Unrecognised text comes back unchanged; a miss or a missing picture returns Nothing.
    ''' </summary>
    Private Function GetDirectClickNewValue(ByVal X As Integer, ByVal Y As Integer) As Object
        Dim ValueInDB As Object = Nothing
        Dim PicRect As Rectangle
        Dim BOInfo As BusinessObjectInfo
        Dim Pic As Bitmap
        Dim Left As Integer
        Dim Top As Integer
        If (m_CellHeader.m_DataType <> BW2Global.DataTypeEnum.tByteArray) AndAlso (m_CellHeader.m_PictureBehaviour <> PictureBehaviour.TrueFalse) AndAlso (m_CellHeader.m_PictureBehaviour <> PictureBehaviour.Translate) Then
            Return ValueInDB
        End If

        If m_Table.Columns(m_BOIDColumn) Then
            Dim RowIndex As Integer
            Dim BOID As Long

            RowIndex = m_CellRow.m_Node.DataLink
            If (RowIndex >= 0) AndAlso (RowIndex < m_Table.RowCount) Then
                If RowIndex <> m_Table.CurrentRowIndex Then
                    UpdateCellRow()
                    RowIndex = m_CellRow.m_Node.DataLink
                End If
                BOID = CLng(m_Table.GetValue(RowIndex, m_BOIDColumn))
                BOInfo = m_Portal.ConfigurationInfo.BusinessObjectInfos.Item(BOID)
            End If
        End If

        PicRect = New Rectangle(m_CellHeader.m_Rect.Left, m_CellRow.m_Rect.Top, m_CellHeader.m_Rect.Width, m_CellRow.m_Rect.Height)
        Pic = GetPicture(m_CellHeader, m_CellRow)

        If Pic Is Nothing Then
            Return Nothing
        End If

        Left = PicRect.Left
        Top = PicRect.Top

        Select Case m_CellHeader.m_Alignment
            Case TextAlignment.Center
                Left += CInt((PicRect.Width / 2) - (Pic.Width / 2))
            Case TextAlignment.Right
                Left += PicRect.Width - Pic.Width
        End Select

        If (X > Left) AndAlso (X < (Left + Pic.Width)) AndAlso (Y > Top) AndAlso (Y < (Top + Pic.Height)) Then
            ValueInDB = m_Table.GetValue(m_CellRow.m_Node.DataLink, m_CellHeader.m_FieldIndex)
            If m_CellHeader.m_DataType = BW2Global.DataTypeEnum.tByteArray Then
                Return Not CBool(ValueInDB)
            Else

                If ValueInDB IsNot Nothing Then
                    If IsNumeric(ValueInDB) Then
                        If CInt(ValueInDB) = 0 Then
                            Return CInt(-1)
                        Else
                            Return CInt(0)
                        End If
                    Else
                        Dim OldValue As String
                        OldValue = CStr(ValueInDB).ToLower(Globalization.CultureInfo.InvariantCulture).Trim()
                        If (OldValue = "false") OrElse (OldValue = "true") Then
                            If OldValue = "false" Then
                                Return CStr(True)
                            Else
                                Return CStr(False)
                            End If
                        End If
                    End If
                End If
            End If
        End If

        Return ValueInDB
    End Function

    ''' <summary>
    ''' Repositions the open editor after scrolling or layout changes. It shows the editor only when
    ''' its row lies between the first and last visible editable rows and its rectangle is at least
    ''' a button high; otherwise the editor and its inner text box are hidden.
    ''' </summary>
    Private Sub AdjustEditCell()
        Dim TotalRectangle As Rectangle
        Dim RowTest As Integer
        Dim bShow As Boolean

        If IgnoreRefresh Then Exit Sub
        If m_CellHeader Is Nothing Then Exit Sub
        If m_CellRow Is Nothing Then Exit Sub
        If m_EditControl Is Nothing Then Exit Sub
        If m_VisibleRowsHeaders.Count <= 0 Then Exit Sub

        ' The visible header lists may have been rebuilt, so the cell row and header are looked up
        ' again by index to get the current objects.
        m_CellRow = m_VisibleRowsHeaders.Item(m_CellRow.Index)
        m_CellHeader = m_VisibleColumnsHeaders.Item(m_CellHeader.Index)
        If (m_CellRow Is Nothing) OrElse (m_CellHeader Is Nothing) Then
            m_DrawEditCell = False
            m_EditControl.Visible = False
            Exit Sub
        End If

        RowTest = GetNextEditableRowNo(m_VisibleRowsHeaders, 0)
        Dim MaxVisibleEditableRow As Integer
        MaxVisibleEditableRow = GetPreviousEditableRowNo(m_VisibleRowsHeaders, m_VisibleRowsHeaders.Count - 1)
        Dim CellRowNo As Integer = GetRowNo(m_CellRow.m_Node.DataLink)

        ' For example, with visible editable rows 3 to 12 the editor shows for cell row 7 and
        ' hides for row 13.
        bShow = RowTest <= CellRowNo AndAlso MaxVisibleEditableRow >= CellRowNo

        If bShow Then
            TotalRectangle = GetInputRectangle()
            ' A rectangle shorter than the style's button height means the cell is clipped at the
            ' grid edge, so the editor is hidden rather than drawn squashed.
            If TotalRectangle.Height < m_App.CurrentStyle.Metrics.ButtonHeight Then
                m_DrawEditCell = False
                m_EditControl.Visible = False
                bShow = False
            Else
                m_DrawEditCell = True
                m_EditControl.Visible = True
                m_EditControl.Rect = TotalRectangle
            End If
        Else
            m_DrawEditCell = False
            m_EditControl.Visible = False
        End If
        ' The inner text box follows the same decision, and its location is refreshed only when
        ' shown.
        With m_EditControl
            If .InnerTextBox IsNot Nothing Then
                If bShow Then
                    .InnerTextBox.Visible = True
                    .SetLocation(Position)
                Else
                    .InnerTextBox.Visible = False
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Recursively finds the deepest visible level under Node. An expanded node with children
    ''' contributes Level + 2, an expanded leaf Level + 1, and a collapsed node keeps the value
    ''' passed in. For example, an expanded root at level 0 gives 2, and its expanded child at level
    ''' 1 with collapsed children raises that to 3.
    ''' </summary>
    Private Function FindLastVisibleLevelInner(ByVal Node As TGNodes.Node, ByVal MaxExpandedLevelAlreadyFound As Integer) As Integer
        Dim Index As Integer
        Dim ChildNode As TGNodes.Node
        FindLastVisibleLevelInner = MaxExpandedLevelAlreadyFound

        If Node.Expanded Then

            If Node.ChildCount > 0 Then
                FindLastVisibleLevelInner = Math.Max(MaxExpandedLevelAlreadyFound, Node.Level + 2)
                For Index = 0 To Node.ChildCount - 1
                    ChildNode = Node.Nodes.Item(Node.Children(Index))
                    FindLastVisibleLevelInner = FindLastVisibleLevelInner(ChildNode, FindLastVisibleLevelInner)
                Next Index
            Else
                FindLastVisibleLevelInner = Math.Max(MaxExpandedLevelAlreadyFound, Node.Level + 1)
            End If

        End If
    End Function

    ''' <summary>
    ''' Rows start expanded in OLAP style, or when single-expanded behaviour is combined with
    ''' all-expanded collapsing. Column nodes take the same default only in OLAP style.
    ''' </summary>
    Private Sub InitCollapseExand()
        Dim DefaultExpanded As Boolean
        DefaultExpanded = (m_Style = StyleTypes.OLAP) OrElse ((m_BehaviourStyle = BehaviourStyleTypes.SingleExpanded) AndAlso (m_CollapseStyle = CollapseStyleTypes.AllExpanded))

        m_RowNodes.m_DefaultExpanded = DefaultExpanded
        If m_Style = StyleTypes.OLAP Then
            m_ColNodes.m_DefaultExpanded = DefaultExpanded
        End If
    End Sub

    ''' <summary>
    ''' Recounts collapsible nodes and reapplies the expansion mode. Every node with children counts
    ''' towards the maximum; how many of them count as collapsed depends on the behaviour and
    ''' collapse styles.
    ''' </summary>
    Private Sub ResetCollapseExpand()
        Dim RowIndex As Integer
        Dim ColIndex As Integer
        Dim EnumUserExpandeds As IDictionaryEnumerator
        Dim tmpDictionaryEntry As DictionaryEntry
        Dim tmpKey As String

        m_MaxRowsCollapsedCount = 0
        m_MaxColsCollapsedCount = 0
        m_RowsCollapsedCount = 0
        m_ColsCollapsedCount = 0
        For RowIndex = 0 To m_RowNodes.Count - 1
            If m_RowNodes.Item(RowIndex).ChildCount > 0 Then
                m_MaxRowsCollapsedCount += 1
            End If
        Next RowIndex

        If m_Style = StyleTypes.OLAP Then
            For ColIndex = 0 To m_ColNodes.Count - 1
                If m_ColNodes.Item(ColIndex).ChildCount > 0 Then
                    m_MaxColsCollapsedCount += 1
                End If
            Next ColIndex
        End If

        If m_BehaviourStyle = BehaviourStyleTypes.SingleExpanded Then
            If m_SingleExpandedKeyRow <> "" Then
                ExpandSingleToRoot(m_RowNodes, m_SingleExpandedKeyRow)
            End If
            If m_Style = StyleTypes.OLAP Then
                If m_SingleExpandedKeyCol <> "" Then
                    ExpandSingleToRoot(m_ColNodes, m_SingleExpandedKeyCol)
                End If
            End If
        Else
            If m_CollapseStyle = CollapseStyleTypes.AllExpanded Then
                ExpandRootNode(m_RowNodes)
                ' Once the root is expanded, one fewer node is collapsed; for example, 10 parent
                ' rows leave 9 collapsed.
                m_RowsCollapsedCount = m_MaxRowsCollapsedCount - 1
                If m_Style = StyleTypes.OLAP Then
                    ExpandRootNode(m_ColNodes)
                    m_ColsCollapsedCount = m_MaxColsCollapsedCount - 1
                End If
            ElseIf m_CollapseStyle = CollapseStyleTypes.UserSetting Then
                ' User settings start with everything collapsed and subtract one for each stored
                ' key found. In OLAP style one key can match a row node and a column node,
                ' reducing both counters.
                m_RowsCollapsedCount = m_MaxRowsCollapsedCount
                m_ColsCollapsedCount = m_MaxColsCollapsedCount
                EnumUserExpandeds = m_UserExpandeds.GetEnumerator
                Do While EnumUserExpandeds.MoveNext
                    tmpDictionaryEntry = CType(EnumUserExpandeds.Current, DictionaryEntry)
                    ' The node key is taken from each entry's Value, not from its Key.
                    tmpKey = CStr(tmpDictionaryEntry.Value)
                    If m_RowNodes.KeyExists(tmpKey) Then
                        m_RowNodes.SetExpanded(tmpKey, True)
                        m_RowsCollapsedCount -= 1
                    End If
                    If m_Style = StyleTypes.OLAP Then
                        If m_ColNodes.KeyExists(tmpKey) Then
                            m_ColNodes.SetExpanded(tmpKey, True)
                            m_ColsCollapsedCount -= 1
                        End If
                    End If
                Loop
            End If
        End If
    End Sub

    ''' <summary>
    ''' Toggles the node, then recalculates the scrollbar for the axis that Nodes represents;
    ''' OnResize reapplies the layout to the changed row or column count.
    ''' </summary>
    Private Sub SetExpandCollapse(Nodes As TGNodes, Node As TGNodes.Node, CalcScrollVertical As Boolean)
        If Not Node.Expanded Then
            ExpandIndex(Nodes, Node.Index)
        Else
            CollapseIndex(Nodes, Node.Index)
        End If

        If CalcScrollVertical Then
            Me.CalcScrollVertical()
        Else
            CalcScrollHorizontal()
        End If

        OnResize(Position, Size)
    End Sub

#End Region

End Class
End Namespace
