' Drives a grid-based step that turns the items of one sales or purchase document into a new
' target document. The user marks items and edits their quantities, and the chosen items are then
' handed to ProcessTo, which a deriving class supplies. Grid refreshes add the computed quantity
' and check-state columns once, then reapply the user's edits from m_htModifiedData. Property
' changes and grid events keep m_Edit_ID and that dictionary in step with the grid.
' UpdateCheckedState normalises the check flags after every change, spreads checked state up to
' parent rows and enables the save menu.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports System.ComponentModel
Imports Nortavex.Business

Namespace SalesPurchaseBase.Documents
	''' <summary>
	''' The grid control is always named "TG" &amp; Prefix &amp; "DocumentItems", and every column
	''' and runtime property name is built from Prefix. Prefix must therefore be set in OnCreate
	''' before any of these names are used.
	''' </summary>
	<Description("Base class Sales- and Purchase document.")>
    Public Class ProcessTo_Base
        Inherits BusinessSuiteBase

        ''' <summary>
        ''' These values are stored as integers in the Checked column, and their order matters:
        ''' UpdateCheckedState treats any value greater than NotChecked as Checked.
        ''' </summary>
        Public Enum ProcessToItemCheckedStatus
            NonCheckable = 0
            NotChecked = 1
            Checked = 2
        End Enum

        ''' <summary>
        ''' Either "Purchase" or "Sales", chosen in OnCreate from the parent's properties. Column
        ''' names are built from it, such as "SalesDocumentItem_Quantity".
        ''' </summary>
        Private m_Prefix As String
        ''' <summary>
        ''' Holds the user's pending values, keyed by item ID, a dot and the column name, for
        ''' example "42.SalesDocumentItem_Quantity". Keys ignore case. The values are written back
        ''' to the grid on every refresh and read when saving.
        ''' </summary>
        Protected m_htModifiedData As IDictionary(Of String, Object) =
            New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
        ''' <summary>
        ''' Holds the ID of the row whose cell is being edited. 0 means no edit is active, and
        ''' property changes are then not copied into the grid or the dictionary.
        ''' </summary>
        Protected m_Edit_ID As Long
		''' <summary>
		''' Maps document item ID to a replacement quantity. It is read only while the quantity
		''' columns are first added, so entries must be registered before the first grid refresh.
		''' </summary>
		Protected quantityCorrections As IDictionary(Of Long, Decimal) =
			New Dictionary(Of Long, Decimal)  

        ''' <summary>
        ''' Registers a quantity for a document item that replaces the item quantity when the item data is loaded,
        ''' provided it does not exceed the maximum quantity of the item.
        ''' </summary>
        Public Sub AddQuantityCorrection(ByVal documentItemId As Long, ByVal quantity As Decimal)
			' A second call for the same item replaces the earlier quantity.
			quantityCorrections(documentItemId) = quantity
		End Sub

		Public Sub New()
            MyBase.new()
        End Sub

        ReadOnly Property Prefix As String
            <DebuggerStepThrough()>
            Get
                Return m_Prefix
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing while the source GUID property is empty; otherwise it looks the GUID up
        ''' in the portal configuration.
        ''' </summary>
        ReadOnly Property SourceBusinessObjectInfo As BusinessObjectInfo
            Get
                Dim sourceGuid As String = Properties("Runtime_Source_BusinessObject_Guid").ValueAsString
                If String.IsNullOrEmpty(sourceGuid) Then
                    Return Nothing
                Else
                    Return Portal.ConfigurationInfo.BusinessObjectInfos(sourceGuid)
                End If
            End Get
        End Property

        ReadOnly Property TargetBusinessObjectInfo As BusinessObjectInfo
            Get
                Dim targetGuid As String = Properties("Runtime_Target_BusinessObject_Guid").ValueAsString
                If String.IsNullOrEmpty(targetGuid) Then
                    Return Nothing
                Else
                    Return Portal.ConfigurationInfo.BusinessObjectInfos(targetGuid)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returns the document code for the target object, or Nothing when no target GUID is set.
        ''' Callers that call ToLower on it assume a target is set.
        ''' </summary>
        ReadOnly Property TargetDocumentCode As String
            Get
                If TargetBusinessObjectInfo Is Nothing Then
                    Return Nothing
                Else
                    Return SalesPurchaseDocuments.DocumentCode(TargetBusinessObjectInfo.GUID)
                End If
            End Get
        End Property

        ReadOnly Property SourceDocumentCode As String
            Get
                If SourceBusinessObjectInfo Is Nothing Then
                    Return Nothing
                Else
                    Return SalesPurchaseDocuments.DocumentCode(SourceBusinessObjectInfo.GUID)
                End If
            End Get
        End Property


        ''' <summary>
        ''' The prefix must be chosen before MyBase.OnCreate and before the properties below are
        ''' added, because their names contain it.
        ''' </summary>
        Protected Overrides Sub OnCreate()

            If Parent.Properties.Exists("PurchaseDocument_ID") Then
                m_Prefix = "Purchase"
            Else
                m_Prefix = "Sales"
            End If

            MyBase.onCreate()

            ' These runtime properties carry the source item, the source and target object GUIDs,
            ' and the source subject and number. The wizard caption and the server event handlers
            ' read them.
            Properties.Add("Runtime_Source_Item_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
            Properties.Add("Runtime_Source_BusinessObject_Guid", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            Properties.Add("Runtime_Target_BusinessObject_Guid", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            Properties.Add("Runtime_Source_Subject", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            Properties.Add("Runtime_Source_Number", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            Properties.Add("DocumentCode", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)

            ' A property named "RuntimeEdit_" plus a column name marks that column as editable in
            ' the grid. BeforeEditCell and SaveCurrentState both find editable columns by this
            ' naming rule.
            Properties.Add("RuntimeEdit_" & Prefix & "DocumentItem_Quantity", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True)
            Properties.Add("RuntimeEdit_" & Prefix & "DocumentItem_Checked", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)

            ' The save, mark, unmark and mark-text-positions menus are created here. The toolbar,
            ' the row context menu and OnLayout only place them.
            Menus.Add("SaveDocumentItems", "SaveDocumentItems", "disk")
            Menus.Add("Close", "Close")
            Menus.Add("MarkSelected", "Mark_Elements", "smallitem_checked")
            Menus.Add("UnmarkSelected", "Unmark_Elements", "smallitem_unchecked")
            Menus.Add("MarkTextPositions", "MarkTextPositions", "smallitem_checked")
        End Sub

        Protected Overrides Sub OnFillToolBar()
            MyBase.onFillToolBar()
            Host.ToolBar.Add(Menus("SaveDocumentItems"), True)
            Host.ToolBar.AddSeparator()
            Host.ToolBar.Add(Menus("Close"), True)
            Host.ToolBar.AddSeparator()
        End Sub

        ''' <summary>
        ''' Several keys are tested independently, so exactly one branch runs for each known key.
        ''' </summary>
        Protected Overrides Sub OnMenuItemClick(Key As String, button As System.Windows.Forms.MouseButtons)
            MyBase.onMenuItemClick(Key, button)
            ' SaveCurrentState copies every unedited grid value into m_htModifiedData before
            ' ProcessTo runs, so the dictionary holds a value for each row and editable column.
            If (Key = "SaveDocumentItems") Then
                SaveCurrentState()
                SaveDocumentItems()
            End If
            If (Key = "Close") Then
                Close()
            End If
            If Key = "MarkSelected" Then
                MarkSelected(True)
            End If
            If Key = "UnmarkSelected" Then
                MarkSelected(False)
            End If
            If Key = "MarkTextPositions" Then
                MarkTextPositions()
            End If
        End Sub

        ''' <summary>
        ''' Handles caption and document-code updates for any property. It copies edit-property
        ''' changes into the grid only while m_Edit_ID marks an active edit.
        ''' </summary>
        Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)

            ' Captions the save menu "Create" plus the target object's caption and gives it the
            ' target's icon.
            If sender.Name = "Runtime_Target_BusinessObject_Guid" Then
                Dim info As BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(CStr(sender.Value))
                Menus("SaveDocumentItems").CurrentCaption = GetCaptionByKey("Create") & " " & info.CurrentCaption
                Menus("SaveDocumentItems").PictureID = info.PictureKey
            End If

            If sender.Name = "Runtime_Source_BusinessObject_Guid" Then
                Properties("DocumentCode").Value = SalesPurchaseDocuments.DocumentCode(CStr(sender.Value))
            End If

            ' BeforeEditCell sets m_Edit_ID to 0 while it loads the stored value into the edit
            ' property. This exit keeps that load from being written back as a user change.
            If m_Edit_ID = 0 Then Exit Sub

            ' Checked changes stop here. OnSyncUIState applies them to the row's children, while
            ' all other edit columns go through SetData.
            If sender.Name.StartsWith("RuntimeEdit_") Then
                If sender.Name = "RuntimeEdit_" & Prefix & "DocumentItem_Checked" Then
                    If CBool(sender.Value) Then
                        'Wenn neu als angekreuzt markiert wird, Menge in Editierfeld mit Bestellmenge füllen,
                        'Wenn Menge bereits eingegeben (vorher abgehakt und neu abgehakt)
                        'bleibt die eingegebene Menge stehen
                        Try
                            Dim tgItems As TreeGrid = Host.Control("TG" & Prefix & "DocumentItems")
                            Dim ixItem As Integer = tgItems.InnerTable.GetRowIndex(m_Edit_ID, tgItems.IDColumn)
                            ' When an item with quantity 0 is ticked, its quantity becomes
                            ' Maximum_Quantity; for example, 0 becomes 7 when the maximum is 7. A
                            ' quantity typed earlier is kept.
                            If CDec(tgItems.InnerTable.GetValue(ixItem, Prefix & "DocumentItem_Quantity")) = 0 Then
                                Dim quantity As Object = tgItems.InnerTable.GetValue(ixItem, "Maximum_Quantity")
                                tgItems.InnerTable.SetValue(ixItem, Prefix & "DocumentItem_Quantity", quantity)
                                m_htModifiedData(m_Edit_ID & "." & Prefix & "DocumentItem_Quantity") = quantity
                                UpdateCheckedState(tgItems.InnerTable)
                            End If
                        Catch
                        End Try
                    End If
                    ' Unticking needs no quantity change here, so both cases leave without calling
                    ' SetData.
                    Exit Sub
                End If

                ' Copies the new value into the grid row and the modified-data store, clamping it
                ' to MaxValue.
                SetData(sender)

            End If

        End Sub

        ''' <summary>
        ''' Reacts only to events from this document's item grid and routes them by event name.
        ''' </summary>
        Protected Overrides Sub OnControlEvent(sender As Control, e As ControlEventArg)
            MyBase.OnControlEvent(sender, e)
            If sender.Name = "TG" & Prefix & "DocumentItems" Then
                Dim tg As TreeGrid = sender
                Select Case e.Name
                    ' Shows the stored non-checkable reason as a tooltip over the Checked column,
                    ' for example "NotCheckableBecause: <reason>". When there is no reason the
                    ' event stays unhandled.
                    Case "QueryTooltipText"
                        Dim qtt As TreeGrid.QueryTooltipText = e
                        Dim strTooltip As String = ""
                        If qtt.RowIndex >= 0 Then
                            If qtt.ColumnName = Prefix & "DocumentItem_Checked" Then
                                strTooltip = tg.InnerTable.GetValueAsString(qtt.RowIndex, "NonCheckableReason")
                            End If
                        End If
                        If strTooltip <> "" Then
                            qtt.Displaying = True
                            qtt.Handled = True
                            qtt.Text = GetCaptionByKey("NotCheckableBecause") & ": " & strTooltip
                        End If
                    ' Decides whether a cell may be edited and binds it to its RuntimeEdit_
                    ' property. When the cell is not editable, clearing EditProperty while marking
                    ' the event handled blocks the edit.
                    Case "BeforeEditCell"
                        Dim ec As TreeGrid.BeforeEditCell = e
                        Dim ColumnName As String = ec.ColumnName

                        Dim bIsEditable As Boolean = False
                        ' A cell is editable only when its column has a RuntimeEdit_ property and
                        ' the item is checkable. The Checked column is then always editable. Other
                        ' columns also need the Editable flag and the status Checked (2).
                        If Properties.Exists("RuntimeEdit_" & ColumnName) = True _
                            AndAlso CBool(tg.InnerTable.GetValue(Prefix & "DocumentItem_Checkable")) = True Then
                            If String.Equals(ColumnName, (Prefix & "DocumentItem_Checked"), StringComparison.InvariantCultureIgnoreCase) Then
                                bIsEditable = True
                            ElseIf CBool(tg.InnerTable.GetValue(Prefix & "DocumentItem_Editable")) = True _
                                 AndAlso CInt(tg.InnerTable.GetValue(Prefix & "DocumentItem_Checked")) = ProcessToItemCheckedStatus.Checked Then
                                bIsEditable = True
                            End If
                        End If

                        If bIsEditable = True Then
                            Dim v As Object = Nothing
                            m_htModifiedData.TryGetValue(ec.ID & "." & ColumnName, v)

                            ' m_Edit_ID is reset first so that loading the stored value, or
                            ' Nothing, into the property does not count as a user edit in
                            ' OnPropertyChanged.
                            m_Edit_ID = 0
                            Properties("RuntimeEdit_" & ColumnName).Value = v

                            If ColumnName = Prefix & "DocumentItem_Quantity" Then
                                ' Quantity edits are capped by the row's Maximum_Quantity. SetData
                                ' reads this value back as MaxValue when it clamps.
                                Properties("RuntimeEdit_" & ColumnName).MaxValue = tg.InnerTable.GetValueAsDecimal(ec.RowIndex, "Maximum_Quantity").ToString
                            End If

                            ec.EditProperty = Properties("RuntimeEdit_" & ColumnName)
                            OnBeforeEditCell(tg, e, ColumnName)
                            ' Only now does the edit become active, so later property changes are
                            ' written to this row's ID.
                            m_Edit_ID = ec.ID
                            ec.Handled = True
                        Else
                            m_Edit_ID = 0
                            ec.EditProperty = Nothing
                            ec.Handled = True
                        End If
                    ' Ending an edit clears m_Edit_ID, so stray property changes after the edit
                    ' are ignored.
                    Case "BeforeStopEdit"
                        Dim bs As TreeGrid.BeforeStopEdit = e
                        m_Edit_ID = 0
                        bs.EditProperty = Nothing
                        bs.Handled = True
                    Case "RefreshingData"
                        OnDocumentItemsRefreshingData(tg, e)
                    ' A new context menu is built on each request, holding the mark and unmark
                    ' entries.
                    Case "OnShowContextMenu"
                        tg.RowContextMenu = New MenuBar
                        tg.RowContextMenu.Add(Menus("MarkSelected"))
                        tg.RowContextMenu.Add(Menus("UnmarkSelected"))
                End Select
            End If

        End Sub

        ''' <summary>
        ''' Runs on every grid refresh. Computed columns are added only when missing, so their
        ''' values are worked out once per table, while stored user edits are reapplied on every
        ''' pass.
        ''' </summary>
        Protected Overridable Sub OnDocumentItemsRefreshingData(TG As TreeGrid, e As TreeGrid.RefreshingData)

            Dim t As Table = e.Table

            With t

                ' The TotalQuantity column serves as the marker that the quantity columns, and
                ' with them the quantity corrections, have already been set up for this table.
                If Not .Columns.Exists(Prefix & "DocumentItem_TotalQuantity") Then

                    .Columns.Add(Prefix & "DocumentItem_TotalQuantity", DataTypeEnum.tDecimal)
                    .Columns.Add("Remaining_Delivered_Quantity", DataTypeEnum.tDecimal)
                    .Columns.Add("Remaining_Invoiced_Quantity", DataTypeEnum.tDecimal)
                    .Columns.Add("Maximum_Quantity", DataTypeEnum.tDecimal)
                    .Columns.Add("NonCheckableReason", DataTypeEnum.tString)

                    OnAddQuantityColumns(TG, t)

					' A correction is applied only when it does not exceed the row's maximum. With
					' a maximum of 10, a correction of 4 sets the quantity to 4 and records it,
					' while a correction of 12 is ignored.
					If quantityCorrections.Any Then
						For iRow As Integer = 0 To .RowCount - 1
							Dim documentItemId = CLng(.GetValue(iRow, TG.IDColumn))

                            Dim quantity As Decimal

                            If quantityCorrections.TryGetValue(documentItemId, quantity) Then
                                If .GetValueAsDecimal(iRow, "Maximum_Quantity") >= quantity Then
                                    m_htModifiedData(documentItemId & "." & Prefix & "DocumentItem_Quantity") = quantity
                                    .SetValue(iRow, Prefix & "DocumentItem_Quantity", quantity)
                                End If
                            End If
                        Next
                    End If

                End If

                ' The check columns are added separately. They depend on Maximum_Quantity and the
                ' remaining quantities computed above, so this block must follow the quantity
                ' block.
                If .Columns.Exists(Prefix & "DocumentItem_Checked") = False Then

                    .Columns.Add(Prefix & "DocumentItem_Checked", DataTypeEnum.tInteger).ValueFormat = "" 'ProcessToItemCheckedStatus
                    .Columns.Add(Prefix & "DocumentItem_Checkable", DataTypeEnum.tBoolean)
                    .Columns.Add(Prefix & "DocumentItem_Editable", DataTypeEnum.tBoolean)

                    OnAddCheckedColumns(TG, t)

                    'Correct CheckedState
                    UpdateCheckedState(t)
                End If

                ' Lets deriving classes adjust the table before stored edits are written over it.
                OnTableRefreshed(TG)


                ' For each RuntimeEdit_ property, the column name is the text after the first
                ' underscore. Each row's stored value for that column overwrites the value loaded
                ' from the server.
                For Each prop As String In Properties.GetNames
                    If prop.StartsWith("RuntimeEdit_") Then
                        Dim sColumn As String = prop.Substring(prop.IndexOf("_") + 1)
                        For ix As Integer = 0 To .RowCount - 1
                            Dim nID As Long = .GetValue(ix, TG.IDColumn)
                            Dim v As Object = Nothing
                            If m_htModifiedData.TryGetValue(nID & "." & sColumn, v) Then
                                .SetValue(ix, sColumn, v)
                            End If
                        Next
                    End If
                Next
            End With

        End Sub

        ''' <summary>
        ''' Fills TotalQuantity, Maximum_Quantity and the remaining quantities from the delivered
        ''' and invoiced columns when they exist. The target document code decides which remainder
        ''' becomes the new quantity and maximum.
        ''' </summary>
        Protected Overridable Sub OnAddQuantityColumns(TG As TreeGrid, t As Table)
            With t
                Dim targetBusinessObjectGuid = TargetDocumentCode
                For ix As Integer = 0 To .RowCount - 1
                    ' Both start as the original item quantity, and the steps below may lower
                    ' them.
                    .SetValue(ix, Prefix & "DocumentItem_TotalQuantity", .GetValue(ix, Prefix & "DocumentItem_Quantity"))
                    .SetValue(ix, "Maximum_Quantity", .GetValue(ix, Prefix & "DocumentItem_Quantity"))
                Next

                ' Example: total 10 and delivered 3 give a remaining delivered quantity of 7. For
                ' a delivery note target, quantity and maximum also become 7.
                If .Columns.Exists(Prefix & "DocumentItem_Delivered_Quantity") Then
                    For ix As Integer = 0 To .RowCount - 1
                        Dim nDiff As Decimal = CDec(.GetValue(ix, Prefix & "DocumentItem_TotalQuantity")) - CDec(.GetValue(ix, Prefix & "DocumentItem_Delivered_Quantity"))
                        .SetValue(ix, "Remaining_Delivered_Quantity", nDiff)
                        Try
                            If targetBusinessObjectGuid = "DeliveryNote" Then
                                .SetValue(ix, Prefix & "DocumentItem_Quantity", nDiff)
                                .SetValue(ix, "Maximum_Quantity", nDiff)
                            End If
                        Catch
                        End Try
                    Next
                End If

                ' nDiff starts from the current quantity, which the delivery step may already have
                ' lowered, while nDiff2 starts from the total. With total 10 and invoiced 4, an
                ' invoice target gets quantity and maximum 6, and the remainder is also 6.
                If .Columns.Exists(Prefix & "DocumentItem_Invoiced_Quantity") Then
                    For ix As Integer = 0 To .RowCount - 1
                        Dim nDiff As Decimal = CDec(.GetValue(ix, Prefix & "DocumentItem_Quantity")) - CDec(.GetValue(ix, Prefix & "DocumentItem_Invoiced_Quantity"))
                        Dim nDiff2 As Decimal = CDec(.GetValue(ix, Prefix & "DocumentItem_TotalQuantity")) - CDec(.GetValue(ix, Prefix & "DocumentItem_Invoiced_Quantity"))
                        .SetValue(ix, "Remaining_Invoiced_Quantity", nDiff2)
                        If targetBusinessObjectGuid = "Invoice" Then
                            .SetValue(ix, Prefix & "DocumentItem_Quantity", nDiff)
                            .SetValue(ix, "Maximum_Quantity", nDiff)
                        End If
                    Next
                End If

            End With
        End Sub

        ''' <summary>
        ''' Works out, for each row, whether it can be checked, whether it starts checked and
        ''' whether its quantity can be edited. The IsCheckable, IsChecked and IsEditable hooks can
        ''' override these defaults, and the result goes into three columns.
        ''' </summary>
        Protected Overridable Sub OnAddCheckedColumns(TG As TreeGrid, t As Table)
            With t
                For ix As Integer = 0 To .RowCount - 1
                    Dim nBOID As Long = .GetValueAsInt64(ix, TG.BOIDColumn)
                    Dim boiPos As BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(nBOID)
                    Dim bIsItemInGroup As Boolean = boiPos.IsInGroup("3fe286ee-c75f-48dc-9c73-1775b0205911")

                    Dim bCheckable As Boolean = True
                    Dim bEditableDefault As Boolean = False
                    Dim nonCheckableReason As String = ""
                    ' Membership in the fixed object group decides which rules apply. For a
                    ' delivery note target, items of that group with nothing left to deliver
                    ' cannot be checked, except the two listed object types.
                    If bIsItemInGroup Then
                        ' For group items, a target other than a delivery note makes the item
                        ' editable by default, and therefore checked by default.
                        If String.Equals(TargetDocumentCode, "deliverynote", StringComparison.InvariantCultureIgnoreCase) Then
                            If CDec(.GetValue(ix, "Remaining_Delivered_Quantity")) = 0 Then
                                If boiPos.GUID = "02828481-72fe-4fc4-b90c-e6c9b03adcac" _
                                    OrElse boiPos.GUID = "d4dff730-df13-4574-a6c3-d61c80693d06" Then
                                    bCheckable = True
                                Else
                                    bCheckable = False
                                    ' The reason text comes from the cached medium text of the
                                    ' delivery status Complete, and the QueryTooltipText handler
                                    ' displays it.
                                    nonCheckableReason = Portal.Cache.GetItemTextMedium(DeliveryStatus.ID.Complete)
                                End If
                            End If
                        Else
                            bEditableDefault = True
                        End If
                    Else
                        'Quantity is displayed in text positions in orders
                        If Prefix = "Purchase" AndAlso TargetDocumentCode.ToLower(Globalization.CultureInfo.InvariantCulture) = "order" Then
                            ' Items outside the group start checked and editable only when a
                            ' purchase document is processed into an order.
                            bEditableDefault = True
                        End If
                    End If

                    .SetValue(ix, "NonCheckableReason", nonCheckableReason)

                    ' The hook receives the computed default and can only return a final checkable
                    ' value. The reason text is already set and stays unchanged.
                    bCheckable = IsCheckable(t, ix, bCheckable)

                    Dim bChecked As Boolean = bEditableDefault
                    'Deactivated:
                    '	- if remaining quantity is 0
                    '	- it is a sales purchase document row

                    If bCheckable Then
                        ' Checkable rows outside the group keep their default state, so the
                        ' IsChecked hook is asked only for group items.
                        If bIsItemInGroup Then
                            ' A group item with a maximum of 0 starts unchecked unless the target
                            ' is a delivery note or the item is a document or subtotal discount
                            ' line. Those cases are left to IsChecked.
                            If CDec(.GetValue(ix, "Maximum_Quantity")) = 0 AndAlso Not (String.Equals(TargetDocumentCode, "deliverynote", StringComparison.InvariantCultureIgnoreCase)) Then
                                If Not (boiPos.ID = Nortavex.Business.Constants.Sales.Objects.DocumentDiscountLine.ID _
                                        OrElse boiPos.ID = Nortavex.Business.Constants.Sales.Objects.SubtotalDiscountLine.ID) Then
                                    bChecked = False
                                Else
                                    bChecked = IsChecked(t, ix, bChecked)
                                End If
                            Else
                                bChecked = IsChecked(t, ix, bChecked)
                            End If
                        End If
                    Else
                        bChecked = False
                    End If

                    ' A row can be editable only while it is checked, and IsEditable then narrows
                    ' this default.
                    Dim bEditable As Boolean = bEditableDefault
                    If bChecked Then

                        bEditable = IsEditable(t, ix, bEditable)

                    Else
                        bEditable = False
                    End If

                    .SetValue(ix, Prefix & "DocumentItem_Checkable", bCheckable)
                    .SetValue(ix, Prefix & "DocumentItem_Editable", bEditable)

                    ' Checkable rows become Checked (2) or NotChecked (1); all others become
                    ' NonCheckable (0).
                    .SetValue(ix, Prefix & "DocumentItem_Checked", IIf(bCheckable, IIf(bChecked, ProcessToItemCheckedStatus.Checked, ProcessToItemCheckedStatus.NotChecked), ProcessToItemCheckedStatus.NonCheckable))
                Next
            End With
        End Sub

        ''' <summary>
        ''' The mark-text-positions button is added to the grid toolbar only when
        ''' CanProcessTextPositions allows it. An exception from the wizard caption does not stop
        ''' the layout.
        ''' </summary>
        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()

            If CanProcessTextPositions() Then
                Dim TG As TreeGrid = Host.Control("TG" & Prefix & "DocumentItems")
                Dim ix As Integer = TG.ToolBar.AddCell(False)
                TG.ToolBar.Add(Menus("MarkTextPositions"), True, ix)
            End If

            Try
                SetWizardCaption()
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Overridable switch controlling whether the grid toolbar offers the mark-text-positions
        ''' menu.
        ''' </summary>
        Protected Overridable Function CanProcessTextPositions() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Overridable switch used by SetChecked, SetUnchecked and SetUncheckable to decide whether
        ''' a row's new state is also applied up its chain of parent rows.
        ''' </summary>
        Protected Overridable Function PropagateCheckStateToParent() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' The caption is built only when both the target and source GUIDs are set, and it ends
        ''' with the source document number.
        ''' </summary>
        Protected Overridable Sub SetWizardCaption()
            Dim targetGUID As String = Properties("Runtime_Target_BusinessObject_Guid").ValueAsString
            Dim sourceGUID As String = Properties("Runtime_Source_BusinessObject_Guid").ValueAsString
            If Not String.IsNullOrEmpty(targetGUID) AndAlso Not String.IsNullOrEmpty(sourceGUID) Then
                Dim targetInfo As BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(targetGUID)
                Dim sourceInfo As BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(sourceGUID)
                Dim sCaption As String = GetCaptionByKey("Create") & " " & targetInfo.CurrentCaption & " " &
                    GetCaptionByKey("ProcessFrom") & " " & sourceInfo.CurrentCaption & " " & CStr(Properties("Runtime_Source_Number").Value)
                Host.CurrentCaption = sCaption
            End If
        End Sub

        ''' <summary>
        ''' After a Checked edit, applies the new state to the rows that CollectChildrenRecursive
        ''' returns for the edited row, then lets UpdateCheckedState fix the parent rows.
        ''' </summary>
        Protected Overrides Sub OnSyncUIState(reason As BusinessProperty)
            MyBase.OnSyncUIState(reason)
            If m_Edit_ID <> 0 Then
                ' Only a change of the Checked edit property during an active edit triggers the
                ' cascade. Other properties pass through unchanged.
                If reason IsNot Nothing AndAlso reason.Name = "RuntimeEdit_" & Prefix & "DocumentItem_Checked" Then
                    Dim t As Table = CType(Host.Control(("TG" & Prefix & "DocumentItems")), TreeGrid).InnerTable
                    Dim bNewState As Boolean = CBool(reason.Value) 'Checkbox
                    Dim nID As Long = m_Edit_ID
                    Dim idCol As String = Prefix & "DocumentItem_ID"
                    Dim parentCol As String = Prefix & "DocumentItem_Parent_" & Prefix & "DocumentItem_ID"
                    Dim ordercol As String = Prefix & "DocumentItem_NodeOrder"

                    'Kinder bestimmen
                    Dim hTableTool As New HierarchicalTableTool(Portal, t, idCol, parentCol, ordercol)
                    ' Rows missing from the table or not checkable are skipped. Each changed row
                    ' is also recorded in m_htModifiedData so that the next refresh keeps the
                    ' change.
                    For Each iID As Long In hTableTool.CollectChildrenRecursive(New Long() {nID})
                        Dim ix As Integer = t.GetRowIndex(iID, idCol)
                        If ix >= 0 Then
                            If CBool(t.GetValue(ix, Prefix & "DocumentItem_Checkable")) = True Then
                                t.SetValue(ix, Prefix & "DocumentItem_Checked", IIf(bNewState = True, ProcessToItemCheckedStatus.Checked, ProcessToItemCheckedStatus.NotChecked))
                                m_htModifiedData(iID & "." & Prefix & "DocumentItem_Checked") = IIf(bNewState = True, ProcessToItemCheckedStatus.Checked, ProcessToItemCheckedStatus.NotChecked)
                                ' As for the edited row, ticking fills a zero quantity with
                                ' Maximum_Quantity.
                                If bNewState = True AndAlso CDec(t.GetValue(ix, Prefix & "DocumentItem_Quantity")) = 0 Then
                                    Dim quantity As Object = t.GetValue(ix, "Maximum_Quantity")
                                    t.SetValue(ix, Prefix & "DocumentItem_Quantity", quantity)
                                    m_htModifiedData(iID & "." & Prefix & "DocumentItem_Quantity") = quantity
                                End If
                            End If
                        End If
                    Next

                    'Set Parent-Checked-State
                    UpdateCheckedState(t)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Overridable hook that returns the default. OnAddCheckedColumns passes the computed
        ''' value, while MarkSelected and MarkTextPositions pass True.
        ''' </summary>
        Protected Overridable Function IsCheckable(t As BW2Browser.Tools.Table, ix As Integer, bDefault As Boolean) As Boolean
            Return bDefault
        End Function

        ''' <summary>
        ''' Overridable hook that returns the default, asked only for checkable items of the fixed
        ''' group.
        ''' </summary>
        Protected Overridable Function IsChecked(t As BW2Browser.Tools.Table, ix As Integer, bDefault As Boolean) As Boolean
            Return bDefault
        End Function

        ''' <summary>
        ''' Narrows a true default: the row stays editable only when its object GUID equals the
        ''' single GUID tested. A false default is returned unchanged.
        ''' </summary>
        Protected Overridable Function IsEditable(t As BW2Browser.Tools.Table, ix As Integer, bDefault As Boolean) As Boolean
            If bDefault Then
                Dim nBOID As Long = CLng(t.GetValue(ix, Prefix & "DocumentItem_BOID"))
                Dim info As BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(nBOID)
                If info.GUID <> "2302b62e-6a2e-4d5c-b2de-599054c823e8" Then
                    Return False
                End If
            End If
            Return bDefault
        End Function

        ''' <summary>
        ''' Empty hook called after the edit property is bound and before m_Edit_ID is set. Property
        ''' changes made here are therefore not written back.
        ''' </summary>
        Protected Overridable Sub OnBeforeEditCell(TG As TreeGrid, e As TreeGrid.BeforeEditCell, suffix As String)

        End Sub

        ''' <summary>
        ''' Empty hook called on every refresh, after the check columns exist and before stored
        ''' edits are reapplied.
        ''' </summary>
        Protected Overridable Sub OnTableRefreshed(tg As BW2Browser.Controls.TreeGrid)

        End Sub

        ''' <summary>
        ''' Stores a value for the row being edited under its field name. A name with the
        ''' RuntimeEdit_ prefix is reduced to the column name first.
        ''' </summary>
        Protected Sub SetData(prop As String, NewValue As Object)
            If m_Edit_ID = 0 Then Exit Sub
            Dim sFieldName As String = prop
            If prop.StartsWith("RuntimeEdit_") Then
                sFieldName = prop.Substring(prop.IndexOf("_") + 1)
            End If
            ' Nothing removes the stored entry, so the next refresh shows the server value again
            ' instead of an override.
            If NewValue Is Nothing Then
                m_htModifiedData.Remove(m_Edit_ID & "." & sFieldName)
            Else
                m_htModifiedData(m_Edit_ID & "." & sFieldName) = NewValue
            End If
            Try
                Dim TG As TreeGrid = Host.Control("TG" & Prefix & "DocumentItems")
                TG.InnerTable.SetValue(TG.InnerTable.GetRowIndex(m_Edit_ID, TG.IDColumn), sFieldName, NewValue)
                UpdateCheckedState(TG.InnerTable)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Same as the string overload but takes the value from the property, clamps it to MaxValue
        ''' and removes the entry when the property is empty.
        ''' </summary>
        Protected Sub SetData(sender As BusinessProperty)
            If m_Edit_ID = 0 Then Exit Sub
            ' Example: "RuntimeEdit_SalesDocumentItem_Quantity" gives the field
            ' "SalesDocumentItem_Quantity".
            Dim sFieldName As String = sender.Name.Substring(sender.Name.IndexOf("_") + 1)
            Dim NewValue As Object = sender.Value
            'Quantität Checken
            'Check MaxValue
            If sender.MaxValue <> "" AndAlso IsNumeric(sender.MaxValue) Then
                ' Values at or above the maximum are clamped to it; with a maximum of 5, an input
                ' of 7 becomes 5.
                If CDec(NewValue) >= CDec(sender.MaxValue) Then NewValue = CDec(sender.MaxValue)
            End If
            ' The grid update below runs inside Try, so a failed row lookup leaves only the stored
            ' value changed.
            If sender.IsEmpty Then
                m_htModifiedData.Remove(m_Edit_ID & "." & sFieldName)
            Else
                m_htModifiedData(m_Edit_ID & "." & sFieldName) = NewValue
            End If
            Try
                Dim TG As TreeGrid = Host.Control("TG" & Prefix & "DocumentItems")
                TG.InnerTable.SetValue(TG.InnerTable.GetRowIndex(m_Edit_ID, TG.IDColumn), sFieldName, NewValue)
                UpdateCheckedState(TG.InnerTable)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Marks the row NotChecked in the table and in m_htModifiedData. If propagation is on, the
        ''' parent, found by the parent-ID column, is unchecked recursively until a parent ID of 0
        ''' or a missing row ends the chain.
        ''' </summary>
        Protected Sub SetUnchecked(t As BW2Browser.Tools.Table, ix As Integer)
            t.SetValue(ix, Prefix & "DocumentItem_Checked", ProcessToItemCheckedStatus.NotChecked)
            m_htModifiedData(CLng(t.GetValue(ix, Prefix & "DocumentItem_ID")) & "." & Prefix & "DocumentItem_Checked") = ProcessToItemCheckedStatus.NotChecked

            If PropagateCheckStateToParent() Then
                Dim nParentID As Long = CLng(t.GetValue(ix, Prefix & "DocumentItem_Parent_" & Prefix & "DocumentItem_ID"))
                If nParentID <> 0 Then
                    ix = t.GetRowIndex(nParentID, Prefix & "DocumentItem_ID")
                    If ix >= 0 Then
                        SetUnchecked(t, ix)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Applies NonCheckable to the row and, with propagation on, to every ancestor reached
        ''' through the parent-ID column.
        ''' </summary>
        Protected Sub SetUncheckable(t As BW2Browser.Tools.Table, ix As Integer)
            t.SetValue(ix, Prefix & "DocumentItem_Checked", ProcessToItemCheckedStatus.NonCheckable)
            m_htModifiedData(CLng(t.GetValue(ix, Prefix & "DocumentItem_ID")) & "." & Prefix & "DocumentItem_Checked") = ProcessToItemCheckedStatus.NonCheckable

            If PropagateCheckStateToParent() Then
                Dim nParentID As Long = CLng(t.GetValue(ix, Prefix & "DocumentItem_Parent_" & Prefix & "DocumentItem_ID"))
                If nParentID <> 0 Then
                    ix = t.GetRowIndex(nParentID, Prefix & "DocumentItem_ID")
                    If ix >= 0 Then
                        SetUncheckable(t, ix)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Applies Checked to the row and, with propagation on, to every ancestor. This is how
        ''' ticking a child also ticks its parents.
        ''' </summary>
        Protected Sub SetChecked(t As BW2Browser.Tools.Table, ix As Integer)
            t.SetValue(ix, Prefix & "DocumentItem_Checked", ProcessToItemCheckedStatus.Checked)
            m_htModifiedData(CLng(t.GetValue(ix, Prefix & "DocumentItem_ID")) & "." & Prefix & "DocumentItem_Checked") = ProcessToItemCheckedStatus.Checked

            If PropagateCheckStateToParent() Then
                Dim nParentID As Long = CLng(t.GetValue(ix, Prefix & "DocumentItem_Parent_" & Prefix & "DocumentItem_ID"))
                If nParentID <> 0 Then
                    ix = t.GetRowIndex(nParentID, Prefix & "DocumentItem_ID")
                    If ix >= 0 Then
                        SetChecked(t, ix)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Recomputes the check and editable state of every row after any change, stores each
        ''' resulting state and then spreads Checked up to parent rows. It also enables the save
        ''' menu and redraws the grid.
        ''' </summary>
        Protected Sub UpdateCheckedState(t As BW2Browser.Tools.Table)
            Dim htSetChecked As New Hashtable
            Dim htSetUnchecked As New Hashtable

            For ix As Integer = 0 To t.RowCount - 1
                Dim nID As Long = t.GetValue(ix, Prefix & "DocumentItem_ID")
                Dim nChecked As Integer = t.GetValue(ix, Prefix & "DocumentItem_Checked")
                Dim nBOID As Long = t.GetValueAsInt64(ix, Prefix & "DocumentItem_BOID")
                Dim boi As BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(nBOID)
                Dim bIsItemInGroup As Boolean = boi.IsInGroup("3fe286ee-c75f-48dc-9c73-1775b0205911")

                ' A group item that is not checkable, or a row of the single excluded object GUID,
                ' is reduced to NotChecked. A row that ends as Checked is recorded in both
                ' Hashtables.
                If nChecked <> ProcessToItemCheckedStatus.NotChecked Then
                    If bIsItemInGroup Then
                        If CBool(t.GetValue(ix, Prefix & "DocumentItem_Checkable")) = False Then nChecked = ProcessToItemCheckedStatus.NotChecked
                    ElseIf boi.GUID = "cca7a878-b47d-4e41-a2e5-b859a1147deb" Then
                        nChecked = ProcessToItemCheckedStatus.NotChecked
                    End If
                    If nChecked = ProcessToItemCheckedStatus.Checked Then htSetChecked(nID) = ix
                End If

                ' Because of the enum order, this condition holds only for Checked rows.
                If nChecked > ProcessToItemCheckedStatus.NotChecked Then
                    htSetUnchecked(nID) = ix
                End If

                t.SetValue(ix, Prefix & "DocumentItem_Checked", nChecked)

                ' Checked rows get their editable flag from the group or purchase-order rule and
                ' IsEditable. A maximum of 0 turns the row NonCheckable in the table.
                If nChecked = ProcessToItemCheckedStatus.Checked Then
                    Dim bEditable As Boolean = False
                    If bIsItemInGroup OrElse (Prefix = "Purchase" AndAlso TargetDocumentCode.ToLower(Globalization.CultureInfo.InvariantCulture) = "order") Then
                        bEditable = True
                    End If
                    If CDec(t.GetValue(ix, "Maximum_Quantity")) = 0 Then
                        t.SetValue(ix, Prefix & "DocumentItem_Checked", ProcessToItemCheckedStatus.NonCheckable)
                    End If
                    t.SetValue(ix, Prefix & "DocumentItem_Editable", IsEditable(t, ix, bEditable))

                ElseIf nChecked = ProcessToItemCheckedStatus.NotChecked Then
                    t.SetValue(ix, Prefix & "DocumentItem_Editable", False)
                End If

                ' The stored state matches the table, so a checked row with a maximum of 0 is
                ' stored as NonCheckable.
                If nChecked = ProcessToItemCheckedStatus.Checked AndAlso CDec(t.GetValue(ix, "Maximum_Quantity")) = 0 Then
                    m_htModifiedData(nID & "." & Prefix & "DocumentItem_Checked") = ProcessToItemCheckedStatus.NonCheckable
                Else
                    m_htModifiedData(nID & "." & Prefix & "DocumentItem_Checked") = nChecked
                End If
            Next

            ' All unchecks run before any check. Each checked row and its ancestors are first
            ' reset and then set Checked again, so the final state does not depend on Hashtable
            ' order.
            For Each n As DictionaryEntry In htSetUnchecked
                SetUnchecked(t, CInt(n.Value))
            Next

            For Each n As DictionaryEntry In htSetChecked
                SetChecked(t, CInt(n.Value))
            Next

            ' Saving is possible only while at least one row was found checked.
            Menus("SaveDocumentItems").Enabled = htSetChecked.Count > 0
            Dim TG As TreeGrid = Host.Control("TG" & Prefix & "DocumentItems")
            TG.RefreshDataLocal()
        End Sub

        ''' <summary>
        ''' Copies the current grid value of every editable column into m_htModifiedData for rows
        ''' without a stored entry. Existing user edits are not overwritten.
        ''' </summary>
        Protected Sub SaveCurrentState()
            Dim tg As TreeGrid = Host.Control("TG" & Prefix & "DocumentItems")
            For ixCol As Integer = 0 To tg.InnerTable.Columns.Count - 1
                If Properties.Exists("RuntimeEdit_" & tg.InnerTable.Columns.Column(ixCol).Name) Then
                    Dim sFieldName As String = tg.InnerTable.Columns.Column(ixCol).Name
                    For ixRow As Integer = 0 To tg.InnerTable.RowCount - 1
                        Dim nID As Long = tg.InnerTable.GetValue(ixRow, tg.IDColumn)
                        If Not m_htModifiedData.ContainsKey(nID & "." & sFieldName) Then
                            m_htModifiedData(nID & "." & sFieldName) = tg.InnerTable.GetValue(ixRow, sFieldName)
                        End If
                    Next
                End If
            Next
        End Sub

        ''' <summary>
        ''' ProcessTo receives the target object GUID, and the view closes afterwards.
        ''' </summary>
        Protected Overridable Sub SaveDocumentItems()
            Dim targetBusinessObjectGuid As String = Properties("Runtime_Target_BusinessObject_Guid").Value
            ProcessTo(targetBusinessObjectGuid)
            Close()
        End Sub

        ''' <summary>
        ''' Only selected rows that the IsCheckable hook accepts with a default of True are changed.
        ''' UpdateCheckedState then corrects rows that cannot really be checked.
        ''' </summary>
        Protected Overridable Sub MarkSelected(checked As Boolean)
            Dim tg As TreeGrid = Host.Control("TG" & Prefix & "DocumentItems")
            For ix As Integer = 0 To tg.InnerTable.RowCount - 1
                If tg.InnerTable.Rows(ix).Selected _
                    AndAlso IsCheckable(tg.InnerTable, ix, True) = True Then
                    If checked = True Then
                        SetChecked(tg.InnerTable, ix)
                    Else
                        SetUnchecked(tg.InnerTable, ix)
                    End If
                End If
            Next
            UpdateCheckedState(tg.InnerTable)
        End Sub

        ''' <summary>
        ''' Checks every row whose object ID matches one of the four IDs looked up by GUID, provided
        ''' IsCheckable accepts it, and then normalises all states.
        ''' </summary>
        Protected Overridable Sub MarkTextPositions()
            Dim tg As TreeGrid = Host.Control("TG" & Prefix & "DocumentItems")
            For ix As Integer = 0 To tg.InnerTable.RowCount - 1
                Dim nBOID As Long = tg.InnerTable.GetValueAsInt64(ix, Prefix & "DocumentItem_BOID")
                If nBOID = Portal.GetItemIDbyGUID("0c039906-b346-47de-9337-dc722dc7a5fe") _
                    OrElse nBOID = Portal.GetItemIDbyGUID("47810ff4-c0b8-4ccf-bf2b-0a28b6708e36") _
                    OrElse nBOID = Portal.GetItemIDbyGUID("2dba2c25-5469-44b1-8f3c-be8ebd1ea004") _
                    OrElse nBOID = Portal.GetItemIDbyGUID("4ab90e19-824d-4d4b-b281-0976ff54e19e") Then
                    If IsCheckable(tg.InnerTable, ix, True) = True Then SetChecked(tg.InnerTable, ix)
                End If
            Next
            UpdateCheckedState(tg.InnerTable)
        End Sub

		''' <summary>
		''' The base version throws NotImplementedException, so saving works only in a class that
		''' overrides this method.
		''' </summary>
		Protected Overridable Sub ProcessTo(ByVal documentGuid As String)
			Throw New NotImplementedException("Method should be implemented in the derived classes")
		End Sub

        ''' <summary>
        ''' When the source item changes on the server, the item grid's data is invalidated. The
        ''' null-conditional Host access covers a view without a host.
        ''' </summary>
        Protected Overrides Sub OnServerEventItemUpdated(ItemID As Long, boi As BusinessObjectInfo)
            If CLng(Properties("Runtime_Source_Item_ID").Value) = ItemID Then
                Dim tgPos As TreeGrid = Host?.Control("TG" & Prefix & "DocumentItems")
                If tgPos IsNot Nothing Then
                    tgPos.InvalidateData()
                End If

            End If
        End Sub

        ''' <summary>
        ''' Deleting the source item on the server closes this view.
        ''' </summary>
        Protected Overrides Sub OnServerEventItemDeleted(ItemID As Long, boi As BusinessObjectInfo)
            If CLng(Properties("Runtime_Source_Item_ID").Value) = ItemID Then
                Close()
            End If
        End Sub
    End Class
End Namespace
