' Runs a dialog that lists demand items in the TGOverwriteProposals grid and lets the user tick
' which document items should have their purchase proposals overwritten. The Item_Checked cell
' holds 0 (not checkable), 1 (unticked) or 2 (ticked). When a refresh is requested, the helper
' columns are added, and after each refresh MarkOrderedLines resets every row. Ticking goes
' through the RuntimeEdit_Item_Checked property, whose changes switch the Overwrite menu on or
' off. Overwrite collects the ticked item IDs, and OnClose builds the complementary list of every
' other row's ID, so callers should read both lists after the dialog closes.
Imports System.ComponentModel
Imports Nortavex.Shared
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Extension
Imports OblaTec.BW2Browser.Controls
Namespace SalesPurchaseBase.Documents

    <Description("Overwrite purchase proposals.")>
    Public Class OverwritePurchaseProposals
        Inherits BusinessSuiteBase

        ''' <summary>
        ''' Filled only by the Overwrite menu handler with the IDs of rows whose Item_Checked is 2;
        ''' it is cleared each time that handler runs.
        ''' </summary>
        Protected _OverwriteProposalsForDocumentItemIds As New List(Of Long)
        Public ReadOnly Property OverwriteProposalsForDocumentItemIds As List(Of Long)
            Get
                Return _OverwriteProposalsForDocumentItemIds
            End Get
        End Property

        ''' <summary>
        ''' Rebuilt on every close from all grid rows, minus any ID also present in the overwrite
        ''' list.
        ''' </summary>
        Protected _DontOverwriteProposalsForDocumentItemIds As New List(Of Long)
        Public ReadOnly Property DontOverwriteProposalsForDocumentItemIds As List(Of Long)
            Get
                Return _DontOverwriteProposalsForDocumentItemIds
            End Get
        End Property

        ''' <summary>
        ''' The argument is ignored, and the configured column name is returned unchanged.
        ''' </summary>
        Public Function getdocumentrefcolumnname(ByVal dummy As String()) As String
            Return Properties("Runtime_DocumentReferenceColumnName").Value
        End Function

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            Properties.Add("RuntimeEdit_Item_Checked", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            Properties.Add("Runtime_WhereDocumentIdIn", BusinessProperty.BusinessPropertyDataTypeEnum.tArrayOfLong, True)
            ' Default reference columns, which a caller may replace before the grid reads item IDs
            ' through Runtime_DocumentItemReferenceColumnName.
            Properties.Add("Runtime_DocumentReferenceColumnName", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True).Value = "ProductVariantDemandItem_SalesDocument_ID"
            Properties.Add("Runtime_DocumentItemReferenceColumnName", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True).Value = "ProductVariantDemandItem_SalesDocumentItem_ID"

            Menus.Add("SaveIdsToOverwrite", "Overwrite", "disk")
            ' Stays disabled until UpdateButtonState finds a ticked row or sees a tick being set.
            Menus("SaveIdsToOverwrite").Enabled = False
            Menus.Add("Close", "Close")

        End Sub

        Protected Overrides Sub OnFillToolBar()
            MyBase.OnFillToolBar()

            Host.ToolBar.Add(Menus("SaveIdsToOverwrite"), True)
            Host.ToolBar.AddSeparator()

            Host.ToolBar.Add(Menus("Close"), True)
            Host.ToolBar.AddSeparator()

        End Sub

        Dim WithEvents tgOverwriteProposals As TreeGrid
        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()

            ' Assigning the WithEvents field attaches GridDataRefreshedHandler to this grid.
            tgOverwriteProposals = Host.Control("TGOverwriteProposals")

        End Sub

        Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)

            Select Case sender.Name
                Case "RuntimeEdit_Item_Checked"
                    UpdateButtonState(CBool(sender.Value), CBool(OldValue))
            End Select
        End Sub

        ''' <summary>
        ''' Changed starts at +1 when the tick goes from False to True, at -1 when it goes from True
        ''' to False, and at 0 otherwise. With +1 the grid is not scanned. Otherwise each row
        ''' holding 2 adds one, so with -1 one stored tick is cancelled: one ticked row gives 0 and
        ''' leaves the menu disabled, while two give 1 and enable it.
        ''' </summary>
        Protected Sub UpdateButtonState(Optional ByVal currentCheckEdit As Boolean = False, Optional ByVal oldCheckEdit As Boolean = False)
            Dim Changed As Integer = 0
            If currentCheckEdit = False Then
                If oldCheckEdit = True Then
                    Changed = -1
                End If
            End If

            If currentCheckEdit = True And oldCheckEdit = False Then
                Changed = 1
            End If

            If Changed <= 0 Then
                Dim tg As TreeGrid = Host.Control("TGOverwriteProposals")

                For Row = 0 To tg.InnerTable.RowCount - 1
                    Dim Item_Checked As Integer = tg.InnerTable.GetValue(Row, "Item_Checked")
                    If Item_Checked = 2 Then
                        Changed += 1
                        If Changed > 0 Then Exit For
                    End If
                Next
            End If


            Menus("SaveIdsToOverwrite").Enabled = Changed > 0

        End Sub


        Private updatingGrid As Boolean = False
        Private manipulatingCell As Boolean = False
        ''' <summary>
        ''' Both flags are raised by this form's own local refreshes, so those refreshes do not
        ''' reset the rows again.
        ''' </summary>
        Private Sub GridDataRefreshedHandler(sender As TreeGrid) Handles tgOverwriteProposals.DataRefreshed
            If updatingGrid = False AndAlso manipulatingCell = False Then
                MarkOrderedLines(sender)
            End If
        End Sub

        ''' <summary>
        ''' Rewrites every row after a data refresh, so any ticks made before the refresh are lost.
        ''' </summary>
        Private Sub MarkOrderedLines(ByVal sender As TreeGrid)

            Try
                updatingGrid = True

                Dim Table As OblaTec.BW2Browser.Tools.Table = sender.InnerTable
                If Not Table Is Nothing AndAlso Table.RowCount > 0 Then
                    For Row As Integer = 0 To Table.RowCount - 1
                        Dim ProductVariantDemand_ID As Long = Table.GetValue(Row, "ProductVariantDemandItem_ID")
                        Dim Checkable As Boolean = True
                        ' Checkable is fixed at True, so every row becomes tickable and later
                        ' starts as 1 (unticked).
                        Table.SetValue(Row, "Item_Checkable", Checkable)
                        Dim [Readonly] As Boolean = True
                        Dim StatusID As Long = Table.GetValue(Row, "ProductVariantDemandItem_Status_Dimension_ID")
                        ' A row is editable only when its status equals the item resolved from
                        ' this GUID; every other status leaves it read-only.
                        If StatusID = Portal.GetItemIDbyGUID("3409b078-df0f-4c31-9d4c-f1c82fb2a2df") Then
                            [Readonly] = False
                        End If

                        Table.SetValue(Row, "Item_Readonly", [Readonly])
                        Dim Checked As Boolean = False

                        Table.SetValue(Row, "Item_Checked", IIf(Checkable, IIf(Checked, 2, 1), 0))
                    Next
                End If

                ' Events are suppressed for the local refresh that redraws the values written
                ' above.
                sender.IgnoreEvents = True
                sender.RefreshDataLocal()
            Finally
                ' The Finally block lowers the flag even if reading a row throws.
                updatingGrid = False
            End Try

        End Sub

        Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As MouseButtons)
            MyBase.OnMenuItemClick(Key, button)

            If Key = "SaveIdsToOverwrite" Then
                ' The list is rebuilt from the current ticks, so a second click does not
                ' accumulate IDs.
                _OverwriteProposalsForDocumentItemIds.Clear()

                Dim tg As TreeGrid = Host.Control("TGOverwriteProposals")

                For Row = 0 To tg.InnerTable.RowCount - 1
                    Dim DocumentItem_ID As Long = tg.InnerTable.GetValue(Row, Properties("Runtime_DocumentItemReferenceColumnName").Value)

                    Dim Item_Checked As Integer = tg.InnerTable.GetValue(Row, "Item_Checked")
                    If Item_Checked = 2 Then
                        _OverwriteProposalsForDocumentItemIds.Add(DocumentItem_ID)
                    End If
                Next

                ' Closing runs OnClose, which derives the do-not-overwrite list from these IDs.
                Me.Close()
            End If

            If Key = "Close" Then
                Me.Close()
            End If


        End Sub

        Protected Overrides Sub OnClose(ByRef cancel As Boolean)
            ' The list is rebuilt on every close, including the Close menu path, where the
            ' overwrite list is left as it was.
            _DontOverwriteProposalsForDocumentItemIds.Clear()

            Dim tg As TreeGrid = Host.Control("TGOverwriteProposals")

            Dim DocumentItem_ID As Long
            For Row = 0 To tg.InnerTable.RowCount - 1
                DocumentItem_ID = tg.InnerTable.GetValue(Row, Properties("Runtime_DocumentItemReferenceColumnName").Value)

                _DontOverwriteProposalsForDocumentItemIds.Add(DocumentItem_ID)
            Next

            MyBase.OnClose(cancel)

            ' List.Remove drops only the first match, so an ID that appears on two rows stays in
            ' the do-not-overwrite list once.
            For Each l As Long In _OverwriteProposalsForDocumentItemIds
                If _DontOverwriteProposalsForDocumentItemIds.Contains(l) Then
                    _DontOverwriteProposalsForDocumentItemIds.Remove(l)
                End If
            Next


        End Sub
        Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)

            Select Case sender.Name
                Case "TGOverwriteProposals"
                    Dim tg As TreeGrid = sender

                    Select Case e.Name
                        Case "BeforeEditCell"
                            Dim beArgs As TreeGrid.BeforeEditCell = e
                            Dim [Readonly] As Boolean = tg.InnerTable.GetValue(beArgs.RowIndex, "Item_Readonly")

                            ' Only the Item_Checked column on a non-read-only row holding 1 or 2
                            ' gets an editor; a Nothing EditProperty blocks editing of every other
                            ' cell.
                            If beArgs.ColumnName = "Item_Checked" AndAlso [Readonly] = False Then
                                Dim Item_Checked As Integer = CInt(tg.InnerTable.GetValue(beArgs.RowIndex, beArgs.ColumnName))
                                If Item_Checked = 1 OrElse Item_Checked = 2 Then
                                    ' The edit property is preloaded with the current tick so the
                                    ' editor shows 2 as True and 1 as False.
                                    Properties("RuntimeEdit_Item_Checked").Value = (Item_Checked = 2)
                                    beArgs.EditProperty = Properties("RuntimeEdit_Item_Checked")
                                Else
                                    beArgs.EditProperty = Nothing
                                    Properties("RuntimeEdit_Item_Checked").Value = False
                                End If
                            Else
                                beArgs.EditProperty = Nothing
                                Properties("RuntimeEdit_Item_Checked").Value = False
                            End If

                            beArgs.Handled = True
                        Case "BeforeStopEdit"
                            Dim be As TreeGrid.BeforeStopEdit = e
                            ' The value is read before the property is reset, because the reset at
                            ' the next step overwrites it with False.
                            Dim value As Object = be.EditProperty.Value
                            be.EditProperty = Nothing
                            Properties("RuntimeEdit_Item_Checked").Value = False
                            be.Handled = True

                            ' The row is located by its ID column rather than by a row index
                            ' passed in.
                            Dim row As Integer = tg.InnerTable.GetRowIndex(be.ID, tg.IDColumn)
                            ' Maps the edited Boolean back to the cell code, so True becomes 2 and
                            ' False becomes 1.
                            tg.InnerTable.SetValue(row, "Item_Checked", IIf(CBool(value), 2, 1))

                            Try
                                ' The raised flag keeps GridDataRefreshedHandler from calling
                                ' MarkOrderedLines, which would reset this new tick to 1.
                                manipulatingCell = True
                                tg.RefreshDataLocal()
                            Finally
                                manipulatingCell = False
                            End Try


                        Case "RefreshingData"
                            Dim e2 As TreeGrid.RefreshingData = e
                            Dim t As OblaTec.BW2Browser.Tools.Table = e2.Table
                            ' The helper columns are added only when the incoming table lacks
                            ' Item_Checked, so a table that already has them is not given
                            ' duplicates.
                            If t.Columns.Exists("Item_Checked") = False Then
                                t.Columns.Add("Item_Checkable", OblaTec.BW2Global.DataTypeEnum.tBoolean)
                                t.Columns.Add("Item_Readonly", OblaTec.BW2Global.DataTypeEnum.tBoolean)
                                t.Columns.Add("Item_Checked", OblaTec.BW2Global.DataTypeEnum.tInteger).ValueFormat = ""
                            End If

                            ' Called with both arguments False, so Changed starts at 0 and the
                            ' menu is enabled only if a row in the grid already holds 2.
                            UpdateButtonState(False)
                    End Select

            End Select

        End Sub

        ''' <summary>
        ''' Neither server-event override calls the base handler, so server notifications about
        ''' updated or deleted items cause no action in this form.
        ''' </summary>
        Protected Overrides Sub OnServerEventItemUpdated(ItemID As Long, boi As BusinessObjectInfo)

        End Sub

        Protected Overrides Sub OnServerEventItemDeleted(ItemID As Long, boi As BusinessObjectInfo)

        End Sub

    End Class

End Namespace
