' Copies a chart of accounts into a new chart, with the user choosing which grouping and entry
' rows go along. OnCreate fills in a default code, caption and source chart ID from the parent
' item. The user then ticks rows in the TGAccountChartStructure tree grid, through an edit
' property and the context menu. Ticking a row ticks all its ancestors, and unticking a row
' unticks its descendants. On save, the ticked rows are checked for orphans. The chosen groups and
' entries are then exported to an in-memory binary stream and imported back into one DB script
' that also saves the new chart, so everything is written in a single transaction.
' mUpdatedRowIndex carries the edited row from the grid's BeforeEditCell event to
' OnPropertyChanged.
Imports System.IO
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Portal
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports Nortavex.Business

Namespace Financials

    Public Class AccountChartCopyWizard
        Inherits BusinessItem


        ''' <summary>
        ''' Type ID of grouping rows, which are the only rows SetCheckedSelfAndDescendants searches
        ''' for children.
        ''' </summary>
        Public ReadOnly Property GrouppingEntriesBoid As Long
            Get
                Return Constants.Finance.Objects.GeneralLedgerGrouping.Id
            End Get
        End Property
        ''' <summary>
        ''' Prefilling runs only when the parent's business object code contains "AccountChart",
        ''' ignoring case. For example, a parent Dimension_Code of "GL01" becomes Runtime_Code
        ''' "&lt;ReportCopy caption&gt; - GL01".
        ''' </summary>
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            Me.Properties.Add("Runtime_Code", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal)
            Me.Properties.Add("Runtime_Caption", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal)
            Me.Properties.Add("Runtime_SourceAccountChart_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal)

            ' Edit buffer for the grid's check column. Cell edits go through this property so that
            ' OnPropertyChanged can apply them to the grid table.
            Me.Properties.Add("RuntimeEdit_FinancialAccountStructure_Checked", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal)

            If Me.Parent IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.Parent.BusinessObject.Code) AndAlso Me.Parent.BusinessObject.Code.IndexOf("AccountChart", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                Dim caption As String = GetCaptionByKey("ReportCopy")

                If Me.Parent.Properties.Exists("Dimension_Code") Then Me.Properties("Runtime_Code").Value = caption & " - " & Me.Parent.Properties("Dimension_Code").Value
                ' The caption property name is built from the current user's language, so only the
                ' caption in that language is carried over.
                If Me.Parent.Properties.Exists("Caption_Caption" & Portal.User.CurrentLanguage) Then Me.Properties("Runtime_Caption").Value = caption & " - " & Me.Parent.Properties("Caption_Caption" & Portal.User.CurrentLanguage).Value

                ' SaveAccountChart uses this source chart ID in the export filter and as the
                ' translator key.
                Me.Properties("Runtime_SourceAccountChart_ID").Value = Me.Parent.ID
            End If

            Me.Menus.Add("SaveAccountChart", "SaveAccountChart", "disk", "")
            Me.Menus.Add("Close", "Close", "", "")
            ' MarkAll and UnmarkAll are not put on the toolbar. OnControlEvent adds them to the
            ' row context menu instead.
            Me.Menus.Add("MarkAll", "Mark_Elements", "smallitem_checked", "")
            Me.Menus.Add("UnmarkAll", "Unmark_Elements", "smallitem_unchecked", "")
        End Sub

        Protected Overrides Sub OnFillToolBar()
            MyBase.OnFillToolBar()
            Me.Host.ToolBar.Add(Me.Menus("SaveAccountChart"), True)
            Me.Host.ToolBar.AddSeparator()

            Me.Host.ToolBar.Add(Me.Menus("Close"), True)
            Me.Host.ToolBar.AddSeparator()
        End Sub

        ''' <summary>
        ''' For SaveAccountChart, Close runs only if the save returns normally. If the orphan check
        ''' throws, the wizard stays open.
        ''' </summary>
        Protected Overrides Sub OnMenuItemClick(Key As String, button As MouseButtons)
            MyBase.OnMenuItemClick(Key, button)
            If Key = "MarkAll" Then
                Me.SetCheckedAll(True)
            ElseIf Key = "UnmarkAll" Then
                Me.SetCheckedAll(False)
            ElseIf Key = "SaveAccountChart" Then
                Me.SaveAccountChart()
                Me.Close()
            ElseIf Key = "Close" Then
                Me.Close()
            End If
        End Sub

        ''' <summary>
        ''' Row being edited, or -1 when there is none. BeforeEditCell sets it, and
        ''' OnPropertyChanged passes it on. A value of -1 makes UpdateCheckedState skip propagation
        ''' and only refresh the grid.
        ''' </summary>
        Dim mUpdatedRowIndex As Integer = -1
        Protected Overrides Sub OnControlEvent(sender As Control, e As ControlEventArg)
            MyBase.OnControlEvent(sender, e)

            If sender.Name = "TGAccountChartStructure" Then
                With CType(sender, TreeGrid)
                    Select Case e.Name
                        Case "BeforeEditCell"
                            With CType(e, TreeGrid.BeforeEditCell)
                                Dim allowEdit As Boolean = False
                                ' Only the check column of non-formula rows gets an editor, so
                                ' formula rows cannot be ticked by hand.
                                If String.Equals(.ColumnName, "FinancialAccountStructure_Checked", StringComparison.InvariantCultureIgnoreCase) AndAlso CLng(CType(sender, TreeGrid).InnerTable.GetValue(.RowIndex, "FinancialAccountStructure_BOID")) <> Constants.Finance.Objects.GeneralLedgerFormula.Id Then
                                    allowEdit = True
                                End If
                                If allowEdit Then
                                    ' The buffer is loaded with the row's current value before it
                                    ' is handed to the grid, so the editor starts from the row's
                                    ' state.
                                    Dim value As Boolean = CBool(CType(sender, TreeGrid).InnerTable.GetValue(.RowIndex, "FinancialAccountStructure_Checked"))
                                    Me.Properties("RuntimeEdit_FinancialAccountStructure_Checked").Value = value
                                    .EditProperty = Me.Properties("RuntimeEdit_FinancialAccountStructure_Checked")
                                    mUpdatedRowIndex = .RowIndex
                                Else
                                    .EditProperty = Nothing
                                    mUpdatedRowIndex = -1
                                End If
                                e.Handled = True
                            End With
                        ' Ending an edit detaches the buffer and clears the row index, so later
                        ' changes to the buffer cannot touch a stale row.
                        Case "BeforeStopEdit"
                            With CType(e, TreeGrid.BeforeStopEdit)
                                .EditProperty = Nothing
                                e.Handled = True
                                mUpdatedRowIndex = -1
                            End With
                        ' Adds the check column when the table lacks it, with groups ticked and
                        ' entries and formulas unticked. A table that already has the column keeps
                        ' its values.
                        Case "RefreshingData"
                            Dim t As Tools.Table = (CType(e, TreeGrid.RefreshingData)).Table
                            If Not t.Columns.Exists("FinancialAccountStructure_Checked") Then
                                t.Columns.Add("FinancialAccountStructure_Checked", DataTypeEnum.tBoolean)
                                For ix As Integer = 0 To t.RowCount - 1
                                    Dim bo_id As Long = CLng(t.GetValue(ix, "FinancialAccountStructure_BOID"))

                                    If bo_id = Constants.Finance.Objects.GeneralLedgerGrouping.Id Then
                                        t.SetValue(ix, "FinancialAccountStructure_Checked", True)
                                    ElseIf bo_id = Constants.Finance.Objects.GeneralLedgerEntry.Id Then
                                        t.SetValue(ix, "FinancialAccountStructure_Checked", False)
                                    ElseIf bo_id = Constants.Finance.Objects.GeneralLedgerFormula.Id Then
                                        t.SetValue(ix, "FinancialAccountStructure_Checked", False)
                                    End If
                                Next
                            End If
                        Case "OnShowContextMenu"
                            ' A new context menu is built each time it is shown.
                            CType(sender, TreeGrid).RowContextMenu = New MenuBar
                            CType(sender, TreeGrid).RowContextMenu.Add(Me.Menus("MarkAll"))
                            CType(sender, TreeGrid).RowContextMenu.Add(Me.Menus("UnmarkAll"))
                    End Select
                End With
            End If
        End Sub

        Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)
            ' The row index comes from the preceding BeforeEditCell. The new value is ticked
            ' upward or unticked downward through UpdateCheckedState.
            If sender.Name.StartsWith("RuntimeEdit_FinancialAccountStructure_Checked") Then
                Try
                    With CType(Me.Host.Control("TGAccountChartStructure"), TreeGrid)
                        UpdateCheckedState(.InnerTable, mUpdatedRowIndex, CBool(sender.Value))
                    End With
                Catch

                End Try
            End If
        End Sub

        ''' <summary>
        ''' Formula rows are forced to False in both modes. The final call passes Nothing and -1,
        ''' which only refreshes the grid, because propagation is not needed when every row is set.
        ''' </summary>
        Protected Sub SetCheckedAll(isChecked As Boolean)
            With CType(Me.Host.Control("TGAccountChartStructure"), TreeGrid)
                For ix As Integer = 0 To .InnerTable.RowCount - 1
                    If CLng(.InnerTable.GetValue(ix, "FinancialAccountStructure_BOID")) = Constants.Finance.Objects.GeneralLedgerFormula.Id Then
                        .InnerTable.SetValue(ix, "FinancialAccountStructure_Checked", False)
                    Else
                        .InnerTable.SetValue(ix, "FinancialAccountStructure_Checked", isChecked)
                    End If
                Next
            End With
            UpdateCheckedState(Nothing, -1, isChecked)
        End Sub

        ''' <summary>
        ''' Walks up the parent chain by FinancialAccountStructure_ID. For example, ticking entry E
        ''' under group B under group A ticks E, B and A. It stops at parent ID 0 or when the parent
        ''' row is not in the table.
        ''' </summary>
        Protected Sub SetCheckedSelfAndAncestors(t As Tools.Table, ix As Integer, isChecked As Boolean)
            t.SetValue(ix, "FinancialAccountStructure_Checked", isChecked)
            Dim parentId As Long = CLng(t.GetValue(ix, "FinancialAccountStructure_Parent_FinancialAccountStructure_ID"))
            If parentId <> 0 Then
                ix = t.GetRowIndex(parentId, "FinancialAccountStructure_ID")
                If ix >= 0 Then SetCheckedSelfAndAncestors(t, ix, isChecked)
            End If
        End Sub

        ''' <summary>
        ''' Only grouping rows can own children here. Each level scans the whole table for rows
        ''' whose parent ID matches, so unticking a group clears its whole subtree.
        ''' </summary>
        Protected Sub SetCheckedSelfAndDescendants(t As Tools.Table, ix As Integer, isChecked As Boolean)
            t.SetValue(ix, "FinancialAccountStructure_Checked", isChecked)
            Dim structureId As Long = CLng(t.GetValue(ix, "FinancialAccountStructure_ID"))
            Dim boId As Long = CLng(t.GetValue(ix, "FinancialAccountStructure_BOID"))

            If boId = Me.GrouppingEntriesBoid Then
                For j As Integer = 0 To t.RowCount - 1
                    Dim parentId As Long = CLng(t.GetValue(j, "FinancialAccountStructure_Parent_FinancialAccountStructure_ID"))
                    If parentId = structureId Then
                        Dim cId As Long = CLng(t.GetValue(j, "FinancialAccountStructure_ID"))
                        SetCheckedSelfAndDescendants(t, j, isChecked)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Ticking propagates upward and unticking propagates downward. This keeps every ticked
        ''' row's parent ticked, which is the rule SaveAccountChart enforces.
        ''' </summary>
        Protected Sub UpdateCheckedState(t As Tools.Table, index As Integer, isChecked As Boolean)
            If index >= 0 Then
                If isChecked Then
                    SetCheckedSelfAndAncestors(t, index, True)
                Else
                    SetCheckedSelfAndDescendants(t, index, False)
                End If
            End If

            CType(Me.Host.Control("TGAccountChartStructure"), TreeGrid).RefreshDataLocal()
        End Sub

        Protected Sub SaveAccountChart()
            ' boGuids and itemIds are parallel: index 0 holds groups and index 1 holds entries.
            ' The export loop relies on this order, so groups are written and imported before
            ' entries.
            Dim boGuids() As String = {Constants.Finance.Objects.GeneralLedgerGrouping.Guid, Constants.Finance.Objects.GeneralLedgerEntry.Guid}
            Dim groupIds As New List(Of Long)
            Dim entryIds As New List(Of Long)
            Dim itemIds() As List(Of Long) = {groupIds, entryIds}

            With CType(Me.Host.Control("TGAccountChartStructure"), TreeGrid)
                For ix As Integer = 0 To .InnerTable.RowCount - 1
                    If CBool(.InnerTable.GetValue(ix, "FinancialAccountStructure_Checked")) Then
                        Dim id As Long = CLng(.InnerTable.GetValue(ix, "FinancialAccountStructure_ID"))
                        Dim boId As Long = CLng(.InnerTable.GetValue(ix, "FinancialAccountStructure_BOID"))
                        If boId = Constants.Finance.Objects.GeneralLedgerGrouping.Id Then
                            groupIds.Add(id)
                        ElseIf boId = Constants.Finance.Objects.GeneralLedgerEntry.Id Then
                            entryIds.Add(id)
                        End If
                    End If
                Next

                ' Every ticked row with a nonzero parent must have that parent among the ticked
                ' groups. Otherwise nothing is written and an exception is thrown.
                For ix As Integer = 0 To .InnerTable.RowCount - 1
                    If CBool(.InnerTable.GetValue(ix, "FinancialAccountStructure_Checked")) Then
                        Dim parentId As Long = CLng(.InnerTable.GetValue(ix, "FinancialAccountStructure_Parent_FinancialAccountStructure_ID"))
                        If parentId <> 0 Then
                            If Not groupIds.Contains(parentId) Then
                                Throw New InvalidOperationException("It is not possible to copy the chart of accounts with entries selected without their parents")
                            End If
                        End If
                    End If
                Next
            End With

            ' The Using block disposes the script. All saves and imports are queued in one
            ' transaction that is committed when Execute runs.
            Using s As DBScript = Portal.CreateDBScript()
                s.AutomaticCacheUpdate = False

                s.AddBeginTransaction()
                s.AddCommitAllTransactionsOnExecute()

                ' Creates the new chart item from the fixed business object GUID, then copies the
                ' user's code and caption into it.
                Dim i As BusinessItem = Portal.CreateItem("c9484013-0d32-4ea6-a730-a93301723048", False)
                Try

                    i.Properties("Dimension_Code").Value = MyBase.Properties("Runtime_Code").Value
                    i.Properties("Caption_Caption" & Portal.User.CurrentLanguage).Value = MyBase.Properties("Runtime_Caption").Value

                Catch ex As BW2InvalidDataException
                    Portal.Trace.Log(ex, "Failed to copy account chart due to invlid chart code")
                    If ex.InnerException IsNot Nothing Then
                        Throw ex.InnerException
                    Else
                        Throw
                    End If
                End Try
                ' Queues the new chart's save in the script; nothing reaches the database until
                ' Execute. Its GUID is needed below for the translator.
                i.SaveAndCloseToDBScript(s, False)

                Dim ms As New MemoryStream
                Dim w As New IO.BinaryWriter(ms)

                Dim Count As Integer = 0
                Dim tti As Portal.ItemTranslatorInfo = New Portal.ItemTranslatorInfo
                ' Registers the source chart's ID against the new chart's GUID in the translator
                ' that both export and import use.
                tti.AddTranslateIDToGuid(CLng(MyBase.Properties("Runtime_SourceAccountChart_ID").Value), i.GUID)
                tti.ExportAsNewItems = True

                ' Stream layout: for each non-empty list, the business object GUID followed by the
                ' exported rows. Count records how many sections were written, so ticking only
                ' groups gives Count 1 and a single import pass.
                For ixb As Integer = 0 To boGuids.GetUpperBound(0)
                    If itemIds(ixb).Count > 0 Then
                        Dim boi As BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(boGuids(ixb))
                        w.Write(boi.GUID)

                        ' The filter limits rows to the source chart and the ticked IDs. For
                        ' example, IDs 12 and 15 produce "FinancialAccountStructure_ID IN
                        ' (12,15)".
                        Dim filter As String = "FinancialAccountStructure_AccountChart_Dimension_ID = " & CLng(MyBase.Properties("Runtime_SourceAccountChart_ID").Value) & " AND FinancialAccountStructure_ID IN (" & Join(Array.ConvertAll(itemIds(ixb).ToArray, Function(x) x.ToString), ",") & ")"
                        Portal.ExportAllItems(boi, w, filter, "", tti)

                        Count += 1
                    End If
                Next

                ' Rewinds the stream so the sections are read back in the order they were written.
                ms.Seek(0, SeekOrigin.Begin)
                Dim r As New BinaryReader(ms)
                For ix As Integer = 0 To Count - 1
                    Dim tname As String = r.ReadString()
                    Dim tinfo As BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(tname)
                    Portal.ImportTable(r, s, False, tinfo, True, BusinessObjectInfo.ExportDataStyle.Synchronize, tti)
                Next
                ' Import can leave references under "ImportResolveLater". They are resolved here,
                ' after all sections are imported and before the script executes.
                Dim al As ArrayList = s.Item("ImportResolveLater")
                If al IsNot Nothing Then
                    OblaTec.BW2Browser.BusinessObjects.ResolveStruct.Resolve(Me.Portal, s, al)
                End If
                r.Close()
                w.Close()

                s.Execute()
            End Using

        End Sub

    End Class

End Namespace
