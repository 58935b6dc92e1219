Imports OblaTec.BusinessSuite.Reports.ActiveReport




Namespace Reports.ActiveReport.Reports.Sales
Public Class TemplateSalesDocuments
  Inherits DocumentTemplateBaseReport

  Public Sub New(ByVal R As ReportEngine)
    MyBase.New(R)
  End Sub

  ''' <summary>
  ''' Used in sms reports.
  ''' </summary>
  Public Shared Overloads Sub ApplyWaterMark(RE As ReportEngine, Section As ARSections.ARSection, TableMaster As OblaTec.BW2Browser.Tools.Table)
    ' Each control is looked up by name and skipped when the section lacks it, so a layout may
    ' carry any subset of the three.
    Dim watermark1 = Section.Controls("CYRIVO_StatusDraft")

    ' Only row 0 is read, and only when that row exists and the status column is present.
    If Not watermark1 Is Nothing AndAlso Not TableMaster Is Nothing AndAlso TableMaster.RowCount > 0 AndAlso TableMaster.Columns.Exists("SalesDocument_Edit_Status_Dimension_ID") Then
      Dim docStatus = CLng(TableMaster.GetValue(0, "SalesDocument_Edit_Status_Dimension_ID"))
      ' Editing documents always get the draft mark, while Delivering ones get it only when their
      ' BOID is in the fixed group checked below.
      If docStatus = SalesPurchaseBase.DocumentEditStatus.ID.Editing Then
        ' Visibility is only ever switched on here, so otherwise the control keeps its layout
        ' default.
        watermark1.Visible = True
      ElseIf docStatus = SalesPurchaseBase.DocumentEditStatus.ID.Delivering Then
        Dim boid = CStr(TableMaster.GetValue(0, "SalesDocument_BOID"))
        If RE.Portal.IsBOIDInGroup(boid, "66290d02-35d2-44c4-b41b-4be250008eb1") Then
          watermark1.Visible = True
        End If
      End If
    End If


    Dim watermark2 = Section.Controls("CYRIVO_StatusDeleted")
    ' This check repeats the same guards independently, so the deleted mark does not depend on the
    ' draft outcome.
    If Not watermark2 Is Nothing AndAlso Not TableMaster Is Nothing AndAlso TableMaster.RowCount > 0 AndAlso TableMaster.Columns.Exists("SalesDocument_Edit_Status_Dimension_ID") Then
      Dim docStatus = CLng(TableMaster.GetValue(0, "SalesDocument_Edit_Status_Dimension_ID"))
      If docStatus = SalesPurchaseBase.DocumentEditStatus.ID.Deleted Then
        watermark2.Visible = True
      End If
    End If

    Dim txtCopy = Section.Controls("CYRIVO_CopyText")
    If Not txtCopy Is Nothing Then
      ' The copy text is always set, but shown only when printing a copy.
      txtCopy.Text = RE.ReportPrinterCopyCode
      txtCopy.Visible = RE.IsCopy
    End If
  End Sub


End Class
End Namespace
