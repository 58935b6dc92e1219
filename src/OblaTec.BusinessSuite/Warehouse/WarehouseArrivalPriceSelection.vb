' Dialog item in which the user sets the acquisition price to use for each arrival line before
' confirming. Callers fill it through AddLine and SetCurrency, and after it closes they read the
' chosen prices with GetEffectivePrice. Lines are held in a dictionary keyed by line ID. The
' TGArrivalLines grid is rebuilt from that dictionary on every refresh, and edits to the price are
' written back into it. Confirming asks the user first when any line's price is zero.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms

Namespace Warehouse

  Public Class WarehouseArrivalPriceSelection
    Inherits OblaTec.BW2Browser.BusinessObjects.BusinessItem

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Writes a property that exists only once OnCreate has added it.
    ''' </summary>
    Public Sub SetCurrency(currencyId As Long)
      Me.Properties("Runtime_Currency_ID").Value = currencyId
    End Sub

    ''' <summary>
    ''' Keyed by line ID. BeforeStopEdit looks up a line by the grid's SelectedItemID, so that value
    ''' has to be one of these keys.
    ''' </summary>
    Protected Shadows ReadOnly Lines As New Dictionary(Of Long, Line)

    ''' <summary>
    ''' The starting price is derived at once from the three given prices. Adding an ID that is
    ''' already present throws from Dictionary.Add.
    ''' </summary>
    Public Sub AddLine(lineId As Long,
                       productId As Long,
                       productVariantId As Long,
                       averageAcquisitionPrice As Decimal,
                       lastAcquisitionPrice As Decimal,
                       productPrice As Decimal)
      Dim l As New Line With {.ID = lineId,
                              .Product_ID = productId,
                              .ProductVariant_ID = productVariantId,
                              .AverageAcquisitionPrice = averageAcquisitionPrice,
                              .LastAcquisitionPrice = lastAcquisitionPrice,
                              .ProductPrice = productPrice}
      l.ResetEffectivePrice()
      Me.Lines.Add(lineId, l)
    End Sub

    ''' <summary>
    ''' Returns the user's price, or the derived default if the line was never edited; an unknown ID
    ''' throws.
    ''' </summary>
    Public Function GetEffectivePrice(lineId As Long) As Decimal
      If Not Me.Lines.ContainsKey(lineId) Then _
        Throw New ArgumentOutOfRangeException($"Line with id {lineId} does not exist")
      Return Me.Lines(lineId).EffectivePrice
    End Function

    Protected Overrides Sub OnCreate()
      MyBase.OnCreate()
      ' The menu keys added here are the ones that OnFillToolBar and OnMenuItemClick look up.
      Me.Properties.Add("Runtime_Currency_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
      Menus.Add("SaveDocumentItems", "Apply2", "disk", "")
      Menus.Add("Close", "Cancel", "", "")
    End Sub

    Protected Overrides Sub OnFillToolBar()
      MyBase.OnFillToolBar()
      Me.Host.ToolBar.Add(Menus("SaveDocumentItems"), True, 0)
      Me.Host.ToolBar.AddSeparator()
      Me.Host.ToolBar.Add(Menus("Close"), True, 0)
      Me.Host.ToolBar.AddSeparator()
    End Sub

    Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As System.Windows.Forms.MouseButtons)
      MyBase.OnMenuItemClick(Key, button)
      If Key = "SaveDocumentItems" Then
        ' A single zero price among all lines is enough to require confirmation; negative prices
        ' do not trigger it.
        Dim zeroPrice As Boolean = False
        For Each l In Me.Lines.Values
          If l.EffectivePrice = 0 Then
            zeroPrice = True
            Exit For
          End If
        Next
        ' OrElse short-circuits, so the question appears only when a zero price exists. Answering
        ' No leaves DialogResult unset and the dialog open.
        If Not zeroPrice OrElse MsgBox("ZeroAcquisitionPriceConfirmationQuenstion",
                                       "Prime",
                                       MessageBoxStyle.Question,
                                       MessageBoxButtonStyle.YesNo,
                                       Nothing,
                                       "") = MessageBoxButton.Yes Then
          Me.DialogResult = BW2DialogResult.OK
          Exit Sub
        End If
      ElseIf Key = "Close" Then
        Me.DialogResult = BW2DialogResult.Cancel
      End If
    End Sub

    Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control,
                                           ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)
      MyBase.OnControlEvent(sender, e)
      If sender.Name = "TGArrivalLines" Then
        If e.Name = "RefreshingData" Then
          ' Clears and refills the whole table, one row per line in dictionary order, so every
          ' refresh shows the current EffectivePrice values.
          Dim table = DirectCast(e, OblaTec.BW2Browser.Controls.TreeGrid.RefreshingData).Table
          table.DeleteAllRows()
          table.Rows.Add(Me.Lines.Count)
          Dim i As Integer = 0
          For Each l In Me.Lines.Values
            table.SetValue(i,
                           "PurchaseDocumentItem_ID",
                           l.ID)
            table.SetValue(i,
                           "PurchaseDocumentItem_BOID",
                           Nortavex.Business.Constants.Purchase.Objects.ProductLine.Id)
            table.SetValue(i,
                           "Product_ID",
                           l.Product_ID)
            table.SetValue(i,
                           "ProductVariant_ID",
                           l.ProductVariant_ID)
            table.SetValue(i,
                           "AverageArrivalPrice",
                           l.AverageAcquisitionPrice)
            table.SetValue(i,
                           "LastArrivalPrice",
                           l.LastAcquisitionPrice)
            table.SetValue(i,
                           "PurchasePrice",
                           l.ProductPrice)
            table.SetValue(i,
                           "PurchaseDocumentItem_Prize",
                           l.EffectivePrice)
            i += 1
          Next
        ElseIf e.Name = "BeforeStopEdit" Then
          Dim bse = DirectCast(e, OblaTec.BW2Browser.Controls.TreeGrid.BeforeStopEdit)
          Dim newEffectivePrice = CDec(bse.EditProperty.Value)
          ' Clearing EditProperty and setting Handled stops the grid from storing the edit itself.
          ' The value lives only in the dictionary, and RefreshDataLocal redraws it from there
          ' through RefreshingData.
          bse.EditProperty = Nothing
          bse.Handled = True
          Dim g = DirectCast(sender, OblaTec.BW2Browser.Controls.TreeGrid)
          Me.Lines(g.SelectedItemID).EffectivePrice = newEffectivePrice
          g.RefreshDataLocal()
        End If
      End If
    End Sub

    Public Class Line
      Public Property ID As Long
      Public Property Product_ID As Long
      Public Property ProductVariant_ID As Long
      Public Property AverageAcquisitionPrice As Decimal
      Public Property LastAcquisitionPrice As Decimal
      Public Property ProductPrice As Decimal
      Public Property EffectivePrice As Decimal

      ''' <summary>
      ''' Picks the first positive price: average, then last, then product price. Example: average
      ''' 0, last 12.50 and product 15 give 12.50. If both acquisition prices are 0, the product
      ''' price is used even when it is also 0, which later triggers the zero-price question.
      ''' </summary>
      Public Sub ResetEffectivePrice()
        If Me.AverageAcquisitionPrice > 0 Then
          Me.EffectivePrice = Me.AverageAcquisitionPrice
        ElseIf Me.LastAcquisitionPrice > 0 Then
          Me.EffectivePrice = Me.LastAcquisitionPrice
        Else
          Me.EffectivePrice = Me.ProductPrice
        End If
      End Sub

    End Class

  End Class

End Namespace
