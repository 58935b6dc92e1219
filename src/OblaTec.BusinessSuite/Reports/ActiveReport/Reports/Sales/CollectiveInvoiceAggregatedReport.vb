' Prints only top-level document items. Detail rows with a nonzero parent item ID are hidden. Base
' formatting runs only for Detail rows that are shown and for the ReportHeader.
Namespace Reports.ActiveReport.Reports.Sales
Public Class CollectiveInvoiceAggregatedReport
  '_____________________________
  'Only display producte as detail
  '_____________________________

  Inherits DocumentAndDocumentItemBaseReport

  Public Sub New(ByVal R As ReportEngine)
    MyBase.New(R)
  End Sub


  Protected Overrides Sub OnFormat(ByVal Section As ReportBase.ARSections.ARSection)

    Select Case Section.Name
      Case "Detail"
        ' Any nonzero parent ID hides the row. Sections other than Detail and ReportHeader get no
        ' base formatting at all.
        If CLng(GetFieldValue("Detail.SalesDocumentItem_Parent_SalesDocumentItem_ID")) <> 0 Then
          Section.Visible = False
        Else
          Section.Visible = True

          MyBase.OnFormat(Section)


        End If
      Case "ReportHeader"
        MyBase.OnFormat(Section)

    End Select
  End Sub


End Class
End Namespace
