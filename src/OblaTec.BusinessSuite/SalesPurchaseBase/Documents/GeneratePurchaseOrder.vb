' Builds a purchase order from the items shown in a document's tree grid. While the grid is
' filled, OnAddQuantityColumns cuts each row's quantity to what is still unpurchased, and
' OnAddCheckedColumns decides which rows may be selected and edited. ProcessTo then gathers the
' selected rows and their edited quantities. It passes them, with the source product line, to the
' container's IPurchaseOrderGenerator, then opens the new order through OnAfterProcessTo.
Imports System.ComponentModel
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BusinessSuite.SalesPurchaseBase
Imports Nortavex.Business.SalesPurchase.PurchaseOrderConversion
Imports Nortavex.Common
Imports Nortavex.ObjectModel
Imports Nortavex.Shared

Namespace SalesPurchaseBase.Documents

  <Description("Generate purchase order.")>
  Public Class GeneratePurchaseOrder
    Inherits ProcessTo_Base

    Protected Overrides Sub ProcessTo(ByVal documentGuid As String)
      Dim accountsId As New HashSet(Of Long)
      Dim TG As OblaTec.BW2Browser.Controls.TreeGrid = Host.Control("TG" + Prefix + "DocumentItems")
      Dim builder As New System.Text.StringBuilder()

      ' Collects the grid-row IDs, from the ID column, of rows whose checked column equals 2.
      For i As Integer = 0 To TG.InnerTable.RowCount - 1
        If CInt(TG.InnerTable.GetValue(i, Prefix & "DocumentItem_Checked")) = 2 Then
          accountsId.Add(CLng(TG.InnerTable.GetValue(i, TG.IDColumn)))
        End If
      Next
      Dim stockItemsQuantities As New Dictionary(Of Long, Decimal)
      For Each modifiedData As KeyValuePair(Of String, Object) In m_htModifiedData
        Dim key As String = modifiedData.Key
        ' Edited keys look like "<itemId>.<column>", so the text before the first dot is parsed as
        ' the item ID. Only selected items with an edited quantity get an entry. Dictionary.Add
        ' throws if one ID appears under two matching keys.
        If key.Contains("DocumentItem_Quantity") Then
          Dim itemId As Long = CLng(key.Substring(0, key.IndexOf("."c)))
          If accountsId.Contains(itemId) Then
            stockItemsQuantities.Add(itemId, CDec(modifiedData.Value))
          End If
        End If
      Next

      Dim productLineId As Long = Properties("Runtime_Source_Item_ID").ValueAsInt64
      If accountsId.Count = 0 Then
        Return
      End If
      Dim purchaseOrder As ItemUniqueId = Nortavex.ContainerFactory.GetItem(Of IPurchaseOrderGenerator)().CreatePurchaseOrder(productLineId, stockItemsQuantities)
      ' An empty ID means no order was produced, so nothing is opened.
      If Not purchaseOrder.IsEmpty Then
        OnAfterProcessTo(purchaseOrder)
      End If
    End Sub

    Protected Overridable Sub OnAfterProcessTo(targetDocumentId As ItemUniqueId)
      Portal.OpenItem(targetDocumentId.Id).Show()
    End Sub

    Protected Overrides Sub OnAddQuantityColumns(ByVal TG As OblaTec.BW2Browser.Controls.TreeGrid, ByVal t As OblaTec.BW2Browser.Tools.Table)
      With t
        Dim targetDocumentCode As String = Me.TargetDocumentCode

        For i As Integer = 0 To .RowCount - 1
          .SetValue(i, "SalesDocumentItem_TotalQuantity", .GetValue(i, "SalesDocumentItem_Quantity"))
          .SetValue(i, "Maximum_Quantity", .GetValue(i, "SalesDocumentItem_Quantity"))

          ' Remaining quantity is the original sales quantity minus what is already purchased,
          ' floored at zero. For 10 ordered, 4 purchased gives 6, and 12 purchased gives 0 rather
          ' than -2. That result becomes both the editable quantity and its maximum.
          Dim quantity As Decimal = Math.Max(0D, CDec(.GetValue(i, "SalesDocumentItem_TotalQuantity")) - CDec(.GetValue(i, "PurchaseDocumentItem_Quantity")))

          .SetValue(i, "SalesDocumentItem_Quantity", quantity)
          .SetValue(i, "Maximum_Quantity", quantity)
        Next
      End With
    End Sub

    Protected Overrides Sub OnAddCheckedColumns(ByVal TG As OblaTec.BW2Browser.Controls.TreeGrid, ByVal t As OblaTec.BW2Browser.Tools.Table)
      For i As Integer = 0 To t.RowCount - 1
        Dim itemBOID As Long = t.GetValueAsInt64(i, TG.BOIDColumn)
        Dim itemCheckable As Boolean = True
        Dim itemEditable As Boolean = False
        Dim nonCheckableReason As String = ""

        ' Only product-line rows are selectable. Those with nothing left (maximum 0) also get the
        ' "Processed" caption as their reason.
        If itemBOID <> Nortavex.Business.Constants.Sales.Objects.ProductLine.Id Then
          itemCheckable = False
        Else
          If t.GetValueAsDecimal(i, "Maximum_Quantity") = 0 Then
            itemCheckable = False
            nonCheckableReason = GetCaptionByKey("Processed")
          End If
        End If

        itemEditable = itemCheckable
        t.SetValue(i, "NonCheckableReason", nonCheckableReason)

        ' Hooks refine the flags in turn: a row starts checked if editable, can be checked only if
        ' checkable, and stays editable only if checked. The reason is stored before IsCheckable
        ' runs, so a row the hook rejects keeps an empty reason.
        itemCheckable = IsCheckable(t, i, itemCheckable)
        Dim itemChecked As Boolean = itemEditable
        If itemCheckable Then
          itemChecked = IsChecked(t, i, itemChecked)
        Else
          itemChecked = False
        End If

        If itemChecked Then
          itemEditable = IsEditable(t, i, itemEditable)
        Else
          itemEditable = False
        End If

        t.SetValue(i, Prefix + "DocumentItem_Checkable", itemCheckable)
        t.SetValue(i, Prefix + "DocumentItem_Editable", itemEditable)
        t.SetValue(i, Prefix + "DocumentItem_Checked", IIf(itemCheckable, IIf(itemChecked, ProcessToItemCheckedStatus.Checked, ProcessToItemCheckedStatus.NotChecked), ProcessToItemCheckedStatus.NonCheckable))
      Next
    End Sub

    ''' <summary>
    ''' Both overrides return False, switching these base-class options off for this generator.
    ''' </summary>
    Protected Overrides Function CanProcessTextPositions() As Boolean
      Return False
    End Function

    Protected Overrides Function PropagateCheckStateToParent() As Boolean
      Return False
    End Function
  End Class
End Namespace
