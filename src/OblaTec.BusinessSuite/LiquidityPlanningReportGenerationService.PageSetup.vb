Imports DocumentFormat.OpenXml.Spreadsheet

Partial Public Class LiquidityPlanningReportGenerationService
    ''' <summary>
    ''' Keeps the template's margins. A template without margins gets Excel's default ones (inches),
    ''' placed before the page setup as the worksheet schema orders them.
    ''' </summary>
    Private Sub SetPageMargin(ByVal workSheet As Worksheet)
        If workSheet.GetFirstChild(Of PageMargins)() IsNot Nothing Then Return
        Dim margins As New PageMargins() With {.Left = 0.7, .Right = 0.7, .Top = 0.75, .Bottom = 0.75, .Header = 0.3, .Footer = 0.3}
        Dim pageSetup As PageSetup = workSheet.GetFirstChild(Of PageSetup)()
        If pageSetup IsNot Nothing Then
            workSheet.InsertBefore(margins, pageSetup)
        Else
            workSheet.InsertAfter(margins, workSheet.GetFirstChild(Of SheetData)())
        End If
    End Sub

    ''' <summary>
    ''' The page setup (added after the sheet data) and the header (appended at the end) move to
    ''' their schema places, right after the margins, so Excel opens the file without repairing it.
    ''' </summary>
    Private Sub SetPageSetting(ByVal workSheet As Worksheet)
        Dim margins As PageMargins = workSheet.GetFirstChild(Of PageMargins)()
        Dim pageSetup As PageSetup = workSheet.GetFirstChild(Of PageSetup)()
        If margins Is Nothing OrElse pageSetup Is Nothing Then Return
        pageSetup.Remove()
        workSheet.InsertAfter(pageSetup, margins)
        Dim header As HeaderFooter = workSheet.GetFirstChild(Of HeaderFooter)()
        If header IsNot Nothing Then
            header.Remove()
            workSheet.InsertAfter(header, pageSetup)
        End If
    End Sub
End Class
