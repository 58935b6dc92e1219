' Extends the inventory filter dialog with two boolean runtime flags for the report, and checks
' the dialog's input before closing it. OnCreate adds the flags after the base filter has built
' its own properties. When btnOk is clicked, OnControlEvent requires a company and an end date,
' and only then saves the user settings and sets the OK result.
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BusinessSuite.Products

Namespace Products
  Public Class InventoryReportFilter
    Inherits InventoryFilter

    Public Const BusinessObjectGuid As String = "52b64772-8b57-4f04-986e-8688a1da957c"

    Public Sub New()
      MyBase.New()
    End Sub 'New

    Protected Overrides Sub OnCreate()
      MyBase.OnCreate()

      ' The stock flag is explicitly set to True, so quantities and amounts are shown by default;
      ' the serial-number flag keeps whatever initial value Add gives it.
      Dim propInfo As BusinessProperty = Me.Properties.Add("Runtime_ShowItemsOnStockInReport", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)
      propInfo.Value = True
      Me.Properties.Add("Runtime_ShowItemsSerialNumbersInReport", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)
    End Sub 'OnCreate

    Protected Overrides Sub OnControlEvent(sender As OblaTec.BW2Browser.Forms.Control, e As ControlEventArg)
      MyBase.OnControlEvent(sender, e)

      If e.Name = "Click" Then
        Select Case sender.Name
          Case "btnOk"
            ' Zero means no company was chosen; the message is shown and the dialog stays open
            ' without saving settings.
            If CLng(Me.Properties("Runtime_Company_ID").Value) = 0 Then
              Me.MsgBox("ErrorEnterCompany", "Prime", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
              Return
            End If

            ' Date.MinValue is treated as an end date that was never entered.
            If CDate(Me.Properties("Runtime_EndDate").Value) = Date.MinValue Then
              Me.MsgBox("Inventory.ReportDateRequired", "Prime", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
              Return
            End If
            ' Settings are saved only after both checks pass, and before the dialog result closes
            ' the form.
            SaveUserSettings()
            Me.DialogResult = BW2DialogResult.OK
            Exit Select


        End Select
      End If
    End Sub

  End Class
End Namespace
