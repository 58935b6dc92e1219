' Customizes the dialog that processes an offer, order, delivery note or rental into a target
' document. Per-row rules decide which grid lines can be selected. A toolbar checkbox caps offer
' and order lines at the quantity delivered but not yet invoiced, and clicking it reloads the
' grid. A tooltip explains lines that are blocked by RequiresDelivery. For delivery note and order
' sources, CheckSelectedLines runs before the base processing: it selects zero-value discount
' lines and, if the selection invoices every open line completely, it demands that every discount
' line carrying a value is selected or already carried over.
Namespace Sales.Documents
    Public Class ProcessTo_Invoice
        Inherits ProcessTo_Base


        ''' <summary>
        ''' Only lines in the product group get the extra rules below. Every other line goes
        ''' straight to the base check.
        ''' </summary>
        Protected Overrides Function IsCheckable(ByVal t As OblaTec.BW2Browser.Tools.Table, ByVal ix As Integer, ByVal bDefault As Boolean) As Boolean
            Dim BoID As Long = t.GetValue(ix, "SalesDocumentItem_BOID")
            Dim bi As OblaTec.BW2Browser.Infos.BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(BoID)
            ' This is a product line
            If bi.IsInGroup("3fe286ee-c75f-48dc-9c73-1775b0205911") Then

                If String.Equals(SourceDocumentCode, "deliverynote", StringComparison.InvariantCultureIgnoreCase) OrElse
                    String.Equals(SourceDocumentCode, "order", StringComparison.InvariantCultureIgnoreCase) OrElse
                    String.Equals(SourceDocumentCode, "rental", StringComparison.InvariantCultureIgnoreCase) Then

                    ' A fully invoiced line is decided here only if its type is one of the two
                    ' matched by GUID. Remaining 0 with discount 0 returns False, and remaining 0
                    ' with discount 5 returns True, in both cases without the base check. Other
                    ' fully invoiced lines continue to the rules below.
                    If CDec(t.GetValue(ix, "Remaining_Invoiced_Quantity")) = 0 Then
                        If bi.GUID = "02828481-72fe-4fc4-b90c-e6c9b03adcac" OrElse bi.GUID = "d4dff730-df13-4574-a6c3-d61c80693d06" Then
                            If CDec(t.GetValue(ix, "SalesDocumentItem_Discount")) = 0 Then
                                Return False
                            Else
                                Return True
                            End If
                        End If
                    End If
                End If

                ' An order source passes through both this block and the one above.
                If String.Equals(SourceDocumentCode, "offer", StringComparison.InvariantCultureIgnoreCase) OrElse
                    String.Equals(SourceDocumentCode, "order", StringComparison.InvariantCultureIgnoreCase) Then
                    ' there is only restricion on product lines
                    If Menus("RestrictToDeliveredOnly").Checked Then
                        ' Caps the quantity at delivered minus invoiced, never below zero.
                        ' Delivered 10 and invoiced 4 give 6; delivered 3 and invoiced 5 give 0.
                        ' The cap is also written as the line's quantity, so the proposed quantity
                        ' follows the restriction.
                        Dim maxQuantity As Decimal = Math.Max(0, CDec(t.GetValue(ix, Prefix & "DocumentItem_Delivered_Quantity")) - CDec(t.GetValue(ix, Prefix & "DocumentItem_Invoiced_Quantity")))
                        t.SetValue(ix, "Maximum_Quantity", maxQuantity)
                        t.SetValue(ix, Prefix & "DocumentItem_Quantity", maxQuantity)
                        ' With nothing left to invoice, the row shows the text of the Complete
                        ' delivery status as its reason and cannot be selected.
                        If maxQuantity = 0 Then
                            t.SetValue(ix, "NonCheckableReason", Portal.Cache.GetItemTextMedium(OblaTec.BusinessSuite.SalesPurchaseBase.DeliveryStatus.ID.Complete))
                            Return False
                        End If

                    End If
                End If
            End If

            Return MyBase.IsCheckable(t, ix, bDefault)
        End Function

        Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)
            ' Only events from the item grid are inspected here. Events from other controls go
            ' directly to the base handler.
            If sender.Name = "TG" & Prefix & "DocumentItems" Then
                Dim tg As OblaTec.BW2Browser.Controls.TreeGrid = CType(sender, OblaTec.BW2Browser.Controls.TreeGrid)
                Select Case e.Name
                    Case "QueryTooltipText"
                        Dim m As OblaTec.BW2Browser.Controls.TreeGrid.QueryTooltipText = CType(e, OblaTec.BW2Browser.Controls.TreeGrid.QueryTooltipText)
                        Dim s As String = ""

                        ' A reason is produced only for a RequiresDelivery cell that is set on a
                        ' real row. Negative row indexes, such as header positions, are skipped.
                        If m.RowIndex >= 0 AndAlso m.ColumnName = Prefix & "DocumentItem_RequiresDelivery" AndAlso CBool(tg.InnerTable.GetValue(m.RowIndex, m.ColumnName)) Then
                            s = GetCaptionByKey("SalesDocumentItem_RequiresDelivery")
                        End If

                        If s <> "" Then
                            m.Displaying = True
                            m.Handled = True
                            m.Text = GetCaptionByKey("NotCheckableBecause") & ": " & s
                            Exit Sub
                        End If
                        ' A handled tooltip exits above without calling the base. Every other
                        ' event, including other tooltips from this grid, reaches the base handler
                        ' below.
                        m = Nothing
                End Select
            End If

            MyBase.OnControlEvent(sender, e)
        End Sub

        Protected Overrides Sub OnLayout()
            Dim t As OblaTec.BW2Browser.Controls.TreeGrid = CType(Host.Control("TG" & Prefix & "DocumentItems"), OblaTec.BW2Browser.Controls.TreeGrid)
            ' Adds the restriction checkbox in a new toolbar cell. The Menus lookup expects the
            ' item registered in OnCreate.
            Dim i As Integer = t.ToolBar.AddCell(False)
            t.ToolBar.Add(Menus("RestrictToDeliveredOnly"), True, i)

            MyBase.OnLayout()
        End Sub

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            ' Registers the checkbox that IsCheckable reads when capping offer and order lines.
            Menus.Add("RestrictToDeliveredOnly", OblaTec.BW2Browser.Tools.CheckBoxMenuItem.CheckBoxStyle.CheckBox, False, "RestrictToDeliveredOnly", "deliverynote", "")
        End Sub

        Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As System.Windows.Forms.MouseButtons)
            MyBase.OnMenuItemClick(Key, button)
            ' The base handles the click first. A left click on the checkbox then reloads the
            ' grid, so the rows reflect the new setting.
            If Key = "RestrictToDeliveredOnly" AndAlso button = System.Windows.Forms.MouseButtons.Left Then
                CType(Host.Control("TG" & Prefix & "DocumentItems"), OblaTec.BW2Browser.Controls.TreeGrid).RefreshData()
            End If
        End Sub

        Protected Overrides Sub ProcessTo(ByVal documentGuid As String)

            ' Source codes are compared case-insensitively. A cancellation thrown by
            ' CheckSelectedLines prevents the base processing.
            If String.Compare(SourceDocumentCode, "deliverynote", True) = 0 OrElse String.Compare(SourceDocumentCode, "order", True) = 0 Then
                Dim t As OblaTec.BW2Browser.Tools.Table = CType(Host.Control("TG" & Prefix & "DocumentItems"), OblaTec.BW2Browser.Controls.TreeGrid).InnerTable
                CheckSelectedLines(documentGuid, t, SourceDocumentCode)
            End If
            MyBase.ProcessTo(documentGuid)

        End Sub

        ''' <summary>
        ''' Shared, so it needs no dialog instance. In the first pass, each zero-discount line of
        ''' the first GUID type is selected outright. A zero-discount line of the second type is
        ''' selected only when its parent row is selected, so such lines are not left behind by
        ''' their parent. A missing parent row throws InvalidOperationException.
        ''' </summary>
        Public Shared Sub CheckSelectedLines(ByVal documentGuid As String, ByVal t As OblaTec.BW2Browser.Tools.Table, ByVal SourceDocumentCode As String)
            For i As Integer = 0 To t.RowCount - 1
                Dim BoID As Long = t.GetValue(i, "SalesDocumentItem_BOID")
                Dim Code As String = Portal.CurrentInstance.ConfigurationInfo.BusinessObjectInfos(BoID).GUID
                If Code = "02828481-72fe-4fc4-b90c-e6c9b03adcac" Then
                    If CDec(t.GetValue(i, "SalesDocumentItem_Discount")) = 0 Then
                        t.SetValue(i, "SalesDocumentItem_Checked", ProcessToItemCheckedStatus.Checked)
                    End If
                ElseIf Code = "d4dff730-df13-4574-a6c3-d61c80693d06" Then
                    If CDec(t.GetValue(i, "SalesDocumentItem_Discount")) = 0 Then
                        Dim LineNumber_ID As Long = t.GetValue(i, "SalesDocumentItem_Parent_SalesDocumentItem_ID")
                        Dim ix As Integer = t.GetRowIndex(LineNumber_ID, "SalesDocumentItem_ID")
                        If ix < 0 Then
                            Throw New InvalidOperationException("Found a subtotal discount line without a matching subtotal line")
                        End If
                        If CInt(t.GetValue(ix, "SalesDocumentItem_Checked")) = ProcessToItemCheckedStatus.Checked Then
                            'Rabatt-Zeile auswählen, damit der Umsatzbeleg akzeptiert wird
                            t.SetValue(i, "SalesDocumentItem_Checked", ProcessToItemCheckedStatus.Checked)
                        End If
                    End If
                End If

            Next

            ' Completeness pass. It passes only if every row with an open remaining quantity is
            ' selected with exactly that quantity. Remaining 5 with quantity 5 selected passes;
            ' quantity 3, or an unselected row, fails and skips the discount check below.
            Dim CompleteAllowed As Boolean = True

            For i As Integer = 0 To t.RowCount - 1
                Dim Delivered_Quantity As Decimal = t.GetValue(i, "Remaining_Invoiced_Quantity")
                If Delivered_Quantity > 0 Then
                    Dim Quantity As Decimal = t.GetValue(i, "SalesDocumentItem_Quantity")
                    Dim Checked As Boolean = (CInt(t.GetValue(i, "SalesDocumentItem_Checked")) = ProcessToItemCheckedStatus.Checked)
                    If Quantity <> Delivered_Quantity OrElse Not Checked Then
                        CompleteAllowed = False
                        Exit For
                    End If
                End If
            Next

            If CompleteAllowed Then

                Dim toBeChecked As New List(Of Long)

                ' Collects unselected lines of the two GUID types that carry a nonzero discount.
                ' Zero-discount lines are never collected.
                For i As Integer = 0 To t.RowCount - 1
                    If CInt(t.GetValue(i, "SalesDocumentItem_Checked")) <> ProcessToItemCheckedStatus.Checked Then
                        Dim BoID As Long = t.GetValue(i, "SalesDocumentItem_BOID")
                        Dim Code As String = Portal.CurrentInstance.ConfigurationInfo.BusinessObjectInfos(BoID).GUID
                        If Code = "02828481-72fe-4fc4-b90c-e6c9b03adcac" OrElse Code = "d4dff730-df13-4574-a6c3-d61c80693d06" Then
                            If CDec(t.GetValue(i, "SalesDocumentItem_Discount")) <> 0 Then toBeChecked.Add(CLng(t.GetValue(i, "SalesDocumentItem_ID")))
                        End If
                    End If
                Next

                If toBeChecked.Count > 0 Then
                    'Fehlermeldung
                    Dim sSQL As New System.Text.StringBuilder
                    ' Counts how many of those ids already appear as source items in documents of
                    ' the target type. The source column name embeds SourceDocumentCode exactly as
                    ' passed.
                    sSQL.Append("SELECT COUNT(DISTINCT SalesDocumentItem_Source").Append(SourceDocumentCode).Append("_SalesDocumentItem_ID) FROM terpSalesDocumentsItems")
                    sSQL.Append(" JOIN terpSalesDocuments ON SalesDocumentItem_SalesDocument_ID = SalesDocument_ID")
                    sSQL.Append(" WHERE SalesDocument_BOID = ").Append(Portal.CurrentInstance.GetItemIDbyGUID(documentGuid))
                    sSQL.Append(" AND SalesDocumentItem_Source").Append(SourceDocumentCode).Append("_SalesDocumentItem_ID IN (")
                    sSQL.Append(OblaTec.BW2Browser.TextConverter.Join(toBeChecked.ToArray, ","))
                    sSQL.Append(")")
                    ' If any collected discount line is neither selected nor already carried over,
                    ' processing is cancelled. For example, three unselected discount lines with
                    ' only two found raise the cancellation.
                    If CInt(Portal.CurrentInstance.GetSQLValue(sSQL.ToString)) <> toBeChecked.Count Then
                        Throw New BW2CancelledException("TargetDocumentShouldIncludeAllFixDiscountLines")
                    End If
                End If
            End If

        End Sub

    End Class
End Namespace
