' Exports a SQL query result to Excel. Placeholders are resolved through the business item's
' ReplaceSQL, the query runs on its portal, and a non-empty result is written starting at row 1,
' column 1.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Portals
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Tools.OfficeIntegration

Namespace SystemSolution

  Public Class ExcelExport

    Private m_BItem As BusinessItem = Nothing
    Private m_SQL As String = ""

    Public Sub New(BItem As BusinessItem, SQL As String)
      m_BItem = BItem
      m_SQL = SQL
    End Sub

    Public Sub Export()
      ' m_SQL keeps the resolved text, so a second Export call resolves the already-resolved SQL.
      m_SQL = m_BItem.ReplaceSQL(m_SQL, False, Nothing, False)
      Dim Result As Table = m_BItem.Portal.GetTable(m_SQL)
      If Result Is Nothing OrElse Result.RowCount <= 0 Then Exit Sub
      Dim exp As New Excel.Export(m_BItem, Result)
      exp.Export(1, 1)
    End Sub
  End Class


End Namespace
