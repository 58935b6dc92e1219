' Template report for purchase documents, plus the shared watermark routine that page headers
' call. That routine reveals the draft or deleted marker from the edit status in master row 0, and
' sets the copy text from the engine, showing it only on copies.
Imports OblaTec.BW2Browser.Tools

Namespace Reports.ActiveReport.Reports.Purchase
	Public Class TemplatePurchaseDocuments
        Inherits DocumentTemplateBaseReport

        Public Sub New(R As ReportEngine)
            MyBase.New(R)
        End Sub

        Public Shared Sub ApplyWaterMark(RE As ReportEngine, Section As ReportBase.ARSections.ARSection, TableMaster As Table)
            Dim oControlDraft As ReportBase.ARControls.ARControl = Section.Controls.Item("CYRIVO_StatusDraft")
            If oControlDraft IsNot Nothing Then
                ' Without a master table or row, the status markers keep their designed
                ' visibility.
                If TableMaster IsNot Nothing AndAlso TableMaster.RowCount > 0 Then
                    If TableMaster.Columns.Exists("PurchaseDocument_Edit_Status_Dimension_ID") AndAlso _
                        CLng(TableMaster.GetValue(0, "PurchaseDocument_Edit_Status_Dimension_ID")) = SalesPurchaseBase.DocumentEditStatus.ID.Editing Then
                        oControlDraft.Visible = True
                    End If
                End If
            End If

            Dim oControlDeleted As ReportBase.ARControls.ARControl = Section.Controls.Item("CYRIVO_StatusDeleted")
            If oControlDeleted IsNot Nothing Then
                If TableMaster IsNot Nothing AndAlso TableMaster.RowCount > 0 Then
                    If TableMaster.Columns.Exists("PurchaseDocument_Edit_Status_Dimension_ID") AndAlso _
                        CLng(TableMaster.GetValue(0, "PurchaseDocument_Edit_Status_Dimension_ID")) = SalesPurchaseBase.DocumentEditStatus.ID.Deleted Then
                        oControlDeleted.Visible = True
                    End If
                End If
            End If

            'change copy text for copy prints
            Dim oControlCopy As ReportBase.ARControls.ARControl = Section.Controls.Item("CYRIVO_CopyText")
            If oControlCopy IsNot Nothing Then
                ' The text is set even when the print is not a copy; the line after it decides
                ' whether it shows.
                oControlCopy.Text = RE.ReportPrinterCopyCode
                oControlCopy.Visible = RE.IsCopy
            End If
        End Sub

    End Class
End Namespace
