' Feeds the project list subreport one row per fetch from the detail table of the engine's data
' binder, advancing m_RowIndex on each call until the table is exhausted. Each field named in
' m_DetailFields is copied from its column, with the before and after hooks run around every
' field. For rows whose security level is above 1, every field gets a registry text instead.
' Timing is traced when table logging is on.
Imports OblaTec.BusinessSuite.Reports.ActiveReport.Reports.Base
Imports OblaTec.BW2Browser
Imports System.Diagnostics
Imports OblaTec.BW2Global

Namespace Reports.ActiveReport.Reports.Projects
Public Class ProjectListSubreport
    Inherits ReportBase


    Public Sub New(ByVal R As ReportEngine)
        MyBase.New(R)
    End Sub

#Region " FETCH "

    Protected Overrides Sub OnFetchData(ByRef EOF As Boolean)

        ' tsStart is set only when logging is on. The end block checks the same flag, so the
        ' elapsed time is computed only with a real start time.
        Dim tsStart As DateTime
        If Portal.LogGetTables Then
            tsStart = DateTime.Now
            ReportEngine.Portal.Trace.Log("START FetchData for " & CStr(m_RowIndex), Me)
        End If

        Dim TableDetail As Tools.Table = ReportEngine.ActiveReportDataBinder.TableDetail
        ' EOF is signalled for a missing or empty table, or once m_RowIndex has reached the row
        ' count. m_RowIndex is not advanced in that case.
        If TableDetail Is Nothing OrElse TableDetail.RowCount <= 0 OrElse m_RowIndex = TableDetail.RowCount Then
            EOF = True
        Else

            'AUTHORIZED
            Dim IsDataItemAuthorized As Boolean = True
            Dim TextForUnauthorized As String = _
                Me.ReportEngine.BusinessItem.Portal.RegistryEntry("cd0c2aec-d3a6-43b5-866f-1380e048e22e")
            ' m_DetailFields maps field names to column indexes, and its Detail.Security_Level
            ' entry gives the column read for the current row. A level of 2 or more hides every
            ' field of that row.
            Dim securityLevelIndex As Integer = CInt(Me.m_DetailFields("Detail.Security_Level"))
            If CInt(ValidateValue(TableDetail.GetValue(m_RowIndex, securityLevelIndex))) > 1 Then
                IsDataItemAuthorized = False
            End If

            '//Set Data

            Dim dicVal, dicField As DictionaryEntry
            If IsDataItemAuthorized Then
                ' Each field gets its value from the current row, passed through ValidateValue.
                For Each dicField In m_DetailFields
                    Dim fieldIndex As Integer = CInt(m_DetailFields(dicField.Key))
                    OnBeforeFetchColumnData(fieldIndex)
                    CType(InnerActiveReport, GrapeCity.ActiveReports.SectionReport).Fields(CStr(dicField.Key)).Value = _
                        ValidateValue(TableDetail.GetValue(m_RowIndex, fieldIndex))
                    OnAfterFetchColumnData(fieldIndex)
                Next
            Else
                For Each dicVal In m_DetailFields
                    Dim fieldIndex As Integer = CInt(m_DetailFields(dicVal.Key))
                    OnBeforeFetchColumnData(fieldIndex)
                    CType(InnerActiveReport, GrapeCity.ActiveReports.SectionReport).Fields(CStr(dicVal.Key)).Value = TextForUnauthorized
                    OnAfterFetchColumnData(fieldIndex)
                Next
            End If

            'go to the next row
            m_RowIndex += 1
        End If

        If Portal.LogGetTables Then
            Dim tsEnd As DateTime = DateTime.Now
            ' The logged index is the value after the increment, meaning the next row to be
            ' fetched.
            ReportEngine.Portal.Trace.LogTiming("END FetchData for " & CStr(m_RowIndex) & ":" & Format(tsEnd, "HH:mm:ss.ffff"), _
                CInt(tsEnd.Subtract(tsStart).TotalMilliseconds))
        End If

End Sub

#End Region

End Class
End Namespace
