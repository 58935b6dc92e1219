' MarketingProgramReport sorts its detail rows by BW2WBSCode and skips all section formatting.
' DataMarketingProgramReport supplies SQL that loads the document with its company data, and its
' items in node order.
Imports OblaTec.BusinessSuite.Reports.ActiveReport

Namespace Reports.ActiveReport.Reports.Sales
Public Class MarketingProgramReport
  Inherits DocumentAndDocumentItemBaseReport

  Public Sub New(ByVal R As ReportEngine)
    MyBase.New(R)
  End Sub

  Protected Overrides Sub OnBeforePrint(ByVal Section As ReportBase.ARSections.ARSection)
    ' Clearing first drops any inherited sort. Without the column, the existing order stays.
    If TableDetail.Columns.Exists("BW2WBSCode") Then
      TableDetail.SortIndexes.Clear()
      TableDetail.SortIndexes.Add("BW2WBSCode")
      TableDetail.SortIndexes.Sort()
    End If
  End Sub

  ''' <summary>
  ''' This override is empty, so the base formatting never runs for any section.
  ''' </summary>
  Protected Overrides Sub OnFormat(ByVal Section As ReportBase.ARSections.ARSection)


  End Sub
End Class


Public Class DataMarketingProgramReport
  Inherits DataDocumentAndDocumentItemBaseReport

  Public Sub New()

  End Sub
  Protected Overrides Sub OnInit()
    MyBase.OnInit()
    ' The inner joins drop the document when terpSalesDocuments2 or the language dimension has no
    ' match. Company and site are left joins and may come back empty.
    SQLMaster = _
    "SELECT * FROM terpSalesDocuments " & _
    "INNER JOIN terpSalesDocuments2 ON SalesDocument_ID = SalesDocument2_ID " & _
    "INNER JOIN terpDimensions ON SalesDocument_Language_Dimension_ID=Dimension_ID " & _
    "LEFT JOIN terpCompanies ON Company_ID = SalesDocument_Company_ID " & _
    "LEFT JOIN terpCompaniesSites ON CompanySite_ID = SalesDocument_CompanySite_ID " & _
    "WHERE SalesDocument_ID = " & ReportEngine.BusinessItem.ID


    SQLDetail = _
        "SELECT * FROM terpSalesDocumentsItems " & _
        "INNER JOIN terpSalesDocumentsItems2 ON SalesDocumentItem_ID = SalesDocumentItem2_ID " & _
        "WHERE SalesDocumentItem_SalesDocument_ID = " & ReportEngine.BusinessItem.ID & " ORDER BY SalesDocumentItem_NodeOrder"

  End Sub
End Class
End Namespace
