Namespace Sales.Documents

    ''' <summary>
    ''' Narrows the base selection rules when an order is carried into a delivery note. For any
    ''' other source document, checkability and default ticks come from the base class alone.
    ''' </summary>
    Public Class ProcessTo_DeliveryNote

        Inherits ProcessTo_Base

        ''' <summary>
        ''' Only order lines in the listed product group are decided here. Lines of the two listed
        ''' object types with a zero discount are never checkable.
        ''' </summary>
        Protected Overrides Function IsCheckable(ByVal t As OblaTec.BW2Browser.Tools.Table, ByVal ix As Integer, ByVal bDefault As Boolean) As Boolean
            Select Case SourceDocumentCode.ToLower(System.Globalization.CultureInfo.InvariantCulture)
                Case "order"
                    Dim BoID As Long = t.GetValue(ix, "SalesDocumentItem_BOID")
                    Dim bi As OblaTec.BW2Browser.Infos.BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(BoID)
                    If bi.IsInGroup("3fe286ee-c75f-48dc-9c73-1775b0205911") Then
                        ' This is a product line
                        If bi.GUID = "02828481-72fe-4fc4-b90c-e6c9b03adcac" OrElse bi.GUID = "d4dff730-df13-4574-a6c3-d61c80693d06" Then
                            If CDec(t.GetValue(ix, "SalesDocumentItem_Discount")) = 0 Then Return False
                        Else
                            ' This unticks the row as a side effect. Whether it can be ticked is
                            ' still left to the base rule below.
                            If Not CBool(t.GetValue(ix, Prefix & "DocumentItem_RequiresDelivery")) Then SetUnchecked(t, ix)
                        End If
                    End If

            End Select

            Return MyBase.IsCheckable(t, ix, bDefault)
        End Function

        ''' <summary>
        ''' For order product lines the default tick is decided here without the base rule. A line
        ''' is ticked when it requires delivery or something has already been delivered.
        ''' </summary>
        Protected Overrides Function IsChecked(ByVal t As OblaTec.BW2Browser.Tools.Table, ByVal ix As Integer, ByVal bDefault As Boolean) As Boolean
            Select Case SourceDocumentCode.ToLower(System.Globalization.CultureInfo.InvariantCulture)
                Case "order"
                    Dim BoID As Long = t.GetValue(ix, "SalesDocumentItem_BOID")
                    Dim bi As OblaTec.BW2Browser.Infos.BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(BoID)
                    If bi.IsInGroup("3fe286ee-c75f-48dc-9c73-1775b0205911") Then
                        ' This is a product line
                        If CBool(t.GetValue(ix, "SalesDocumentItem_RequiresDelivery")) OrElse
                            CDec(t.GetValue(ix, "SalesDocumentItem_Delivered_Quantity")) > 0 Then
                            Return True
                        Else
                            Return False
                        End If
                    End If

            End Select

            Return MyBase.IsChecked(t, ix, bDefault)
        End Function

        ''' <summary>
        ''' Ids of source lines already carried into the target. The default is empty, so every
        ''' zero-discount line counts as not yet carried. Overrides must return ids comparable with
        ''' SalesDocumentItem_ID.
        ''' </summary>
        Protected Overridable Function GetAlreadyAddedDiscounts() As IEnumerable(Of Long)
            Return Enumerable.Empty(Of Long)()
        End Function

        Protected Overrides Sub ProcessTo(ByVal documentGuid As String)

            Dim t As OblaTec.BW2Browser.Tools.Table = CType(Host.Control("TG" & Prefix & "DocumentItems"), OblaTec.BW2Browser.Controls.TreeGrid).InnerTable

            ' When transfering from an order to a delivery note, there is the additional problem, that discount lines 
            ' can ony be transfered for discout lines that uses the same discount master data. Therefore in the first
            ' step we check the selection of such discount lines and if a discount line doesn't used the same master 
            ' data, then we uncheck that line.
            ' 
            ' But that is only an option, if there are other discount lines in the order document. They could have been 
            ' transfered earlier or simply the user may have deselected them. In those cases, the order of checking and
            ' non-checking lines are not important.
            ' 
            ' So if we don't find a discount Line right here that uses the correct master data, we first need to check
            ' that there isn't already such a line in the delivery note.
            Dim alreadyAddedDiscounts As IEnumerable(Of Long) = GetAlreadyAddedDiscounts()

            For i As Integer = 0 To t.RowCount - 1

                ' Rows are matched by the Id constants, not by group GUID, so this pass runs for
                ' every source document type.
                Dim discountMasterDataItem As Long = t.GetValueAsInt64(i, "SalesDocumentItem_BOID")
                If discountMasterDataItem = Nortavex.Business.Constants.Sales.Objects.DocumentDiscountLine.Id Then
                    ' A zero-discount document discount line is forced on unless it was already
                    ' carried over.
                    If t.GetValueAsDecimal(i, "SalesDocumentItem_Discount") = 0 AndAlso
                        Not alreadyAddedDiscounts.Contains(t.GetValueAsInt64(i, "SalesDocumentItem_ID")) Then
                        t.SetValue(i, "SalesDocumentItem_Checked", ProcessToItemCheckedStatus.Checked)
                    End If
                ElseIf discountMasterDataItem = Nortavex.Business.Constants.Sales.Objects.SubtotalDiscountLine.Id Then
                    If t.GetValueAsDecimal(i, "SalesDocumentItem_Discount") = 0 Then
                        Dim lineNumberIDOfParentItem As Long = t.GetValueAsInt64(i, "SalesDocumentItem_Parent_SalesDocumentItem_ID")
                        ' A negative index means the parent row is not in this table.
                        Dim parentItemIndex As Integer = t.GetRowIndex(lineNumberIDOfParentItem, "SalesDocumentItem_ID")
                        If parentItemIndex < 0 Then
                            ' This should never happen. A subtotal discount line needs to follow a subtotal line. As we iterate through all items, we should have already encountered
                            ' this parent item.
                            Throw New InvalidOperationException("Found a subtotal discount line without a matching subtotal line")
                        End If

                        ' Only the parent's tick counts. A subtotal discount line under an
                        ' unticked subtotal keeps the state the user left it in.
                        If t.GetValueAsInt32(parentItemIndex, "SalesDocumentItem_Checked") = ProcessToItemCheckedStatus.Checked AndAlso
                            Not alreadyAddedDiscounts.Contains(t.GetValueAsInt64(i, "SalesDocumentItem_ID")) Then
                            ' This subtotal discount item has no discount and the parent subtotal is checked. Therefore we have to check the discount line also, or no further processing will be possible
                            t.SetValue(i, "SalesDocumentItem_Checked", ProcessToItemCheckedStatus.Checked)
                        End If
                    End If
                End If
            Next

            ' Stays True only if every row that requires delivery and has a positive remainder is
            ' ticked with a quantity exactly equal to that remainder. For example, a remainder of
            ' 5 with a quantity of 3 makes it False, and the discount check below is then skipped.
            Dim allDeliveryProductItemsChecked As Boolean = True

            ' Next, need to check that we are including all remaining required items. For now, only remaining delivered quantity is relevant
            For i As Integer = 0 To t.RowCount - 1

                If CBool(t.GetValue(i, "SalesDocumentItem_RequiresDelivery")) Then
                    Dim quantityNeedsToBeDelivered As Decimal = t.GetValue(i, "Remaining_Delivered_Quantity")
                    If quantityNeedsToBeDelivered > 0 Then
                        Dim quantityToDeliver As Decimal = t.GetValue(i, "SalesDocumentItem_Quantity")
                        Dim deliveryItemChecked As Boolean = (CInt(t.GetValue(i, "SalesDocumentItem_Checked")) = ProcessToItemCheckedStatus.Checked)

                        If quantityToDeliver <> quantityNeedsToBeDelivered OrElse Not deliveryItemChecked Then
                            allDeliveryProductItemsChecked = False
                        End If
                    End If

                End If
            Next

            If allDeliveryProductItemsChecked Then

                ' Collects unticked lines of the two listed object types that carry a non-zero
                ' discount. Each of them must already exist in a target document.
                Dim toBeChecked As New List(Of Long)

                For i As Integer = 0 To t.RowCount - 1
                    If CInt(t.GetValue(i, "SalesDocumentItem_Checked")) <> ProcessToItemCheckedStatus.Checked Then
                        Dim BoID As Long = t.GetValue(i, "SalesDocumentItem_BOID")
                        Dim bi As OblaTec.BW2Browser.Infos.BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(BoID)
                        If bi.GUID = "02828481-72fe-4fc4-b90c-e6c9b03adcac" OrElse bi.GUID = "d4dff730-df13-4574-a6c3-d61c80693d06" Then
                            If CDec(t.GetValue(i, "SalesDocumentItem_Discount")) <> 0 Then toBeChecked.Add(CLng(t.GetValue(i, "SalesDocumentItem_ID")))
                        End If
                    End If
                Next

                If toBeChecked.Count > 0 Then
                    Dim sSQL As New System.Text.StringBuilder()
                    ' Counts distinct source ids among items of documents whose BOID matches
                    ' documentGuid. The column name is built from SourceDocumentCode, so "order"
                    ' gives SalesDocumentItem_Sourceorder_SalesDocumentItem_ID.
                    sSQL.Append("SELECT COUNT(DISTINCT SalesDocumentItem_Source").Append(SourceDocumentCode).Append("_SalesDocumentItem_ID) FROM terpSalesDocumentsItems")
                    sSQL.Append(" JOIN terpSalesDocuments ON SalesDocumentItem_SalesDocument_ID = SalesDocument_ID")
                    sSQL.Append(" WHERE SalesDocument_BOID = ").Append(Portal.GetItemIDbyGUID(documentGuid))
                    sSQL.Append(" AND SalesDocumentItem_Source").Append(SourceDocumentCode).Append("_SalesDocumentItem_ID IN (")
                    sSQL.Append(OblaTec.BW2Browser.TextConverter.Join(toBeChecked.ToArray(), ","))
                    sSQL.Append(")")

                    ' Any unticked fixed-discount line not found there cancels the whole transfer
                    ' before base processing. For example, 3 collected ids with only 2 found
                    ' throws.
                    If CInt(Portal.GetSQLValue(sSQL.ToString())) <> toBeChecked.Count Then
                        Throw New OblaTec.BW2Browser.BusinessObjects.BW2CancelledException("TargetDocumentShouldIncludeAllFixDiscountLines")
                    End If
                End If
            End If

            ' Runs only after the selection has been adjusted and validated above.
            MyBase.ProcessTo(documentGuid)
        End Sub

    End Class

End Namespace
