' Holds a company's accounting periods and finds the period that contains a given date, plus the
' periods before and after it. Periods are read lazily on first lookup from opening documents that
' are not deleted and have no source document, ordered by start date. Previous and next mean
' neighbours in that list, not gaps in the calendar.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Portal
Imports OblaTec.BW2Global
Imports Nortavex.Business

Namespace Financials

    Public Class AccountingPeriods

        ''' <summary>
        ''' The list is built on first access to Value and reused for every later lookup.
        ''' </summary>
        Private periods As Lazy(Of List(Of AccountingPeriod))

        Public Function GetPeriodByDate(ByVal d As Date) As AccountingPeriod
            Dim ix As Integer = GetIndexByDate(d)
            If ix >= 0 Then
                Return periods.Value(ix)
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns Nothing both when no period contains the date and when the date falls in the
        ''' first period, because then ix is 0.
        ''' </summary>
        Public Function GetPreviousPeriodByDate(ByVal d As Date) As AccountingPeriod
            Dim ix As Integer = GetIndexByDate(d)
            If ix > 0 Then
                Return periods.Value(ix - 1)
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns Nothing when the date falls in the last period, since it has no successor in the
        ''' list.
        ''' </summary>
        Public Function GetNexPeriodByDate(ByVal d As Date) As AccountingPeriod
            Dim ix As Integer = GetIndexByDate(d)
            If ix >= 0 And ix < periods.Value.Count - 1 Then
                Return periods.Value(ix + 1)
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Drops the time of day and does a linear scan, with both ends inclusive. A time late on a
        ''' period's last day still matches that period. When periods overlap, the earliest in the
        ''' list wins.
        ''' </summary>
        Private Function GetIndexByDate(ByVal d As Date) As Integer
            d = d.Date
            For ix As Integer = 0 To periods.Value.Count - 1
                Dim p As AccountingPeriod = periods.Value(ix)
                If p.DateStart <= d AndAlso p.DateEnd >= d Then
                    Return ix
                End If
            Next
            Return -1
        End Function

        ''' <summary>
        ''' The lazy factory reads this field when it first runs. The constructor has assigned it by
        ''' then, so the query sees the real company.
        ''' </summary>
        Public ReadOnly CompanyId As Long

        Public Sub New(ByVal companyIdValue As Long)
            periods = New Lazy(Of List(Of AccountingPeriod))(Function()
                                                                 Dim r As New List(Of AccountingPeriod)
                                                                 ' A company ID of 0 yields an empty list, so every
                                                                 ' lookup then returns Nothing.
                                                                 If (CompanyId <> 0L) Then
                                                                     Dim t As Tools.Table = Portal.CurrentInstance.GetTableNoCacheUpdate(
                                                                            "SELECT " & _
                                                                              "FinancialDocument_Date, " & _
                                                                              "FinancialDocument_DateEnd, " & _
                                                                              "FinancialDocument_DateBlocked, " & _
                                                                              "FinancialDocument_Status_Dimension_ID, " & _
                                                                              "FinancialDocument_AccountingPeriod_Status_Dimension_ID " & _
                                                                            "FROM terpFinancialDocuments " & _
                                                                            "WHERE " & _
                                                                              "FinancialDocument_Company_ID = " & CompanyId & " AND " & _
                                                                              "FinancialDocument_BOID = " & Constants.Finance.Objects.OpeningDocument.Id & " AND " & _
                                                                              "FinancialDocument_Status_Dimension_ID <> " & Constants.Finance.Dimensions.FinancialDocumentStatusDeleted.Id & " AND " & _
                                                                              "FinancialDocument_Source_FinancialDocument_ID IS NULL " & _
                                                                            "ORDER BY FinancialDocument_Date ASC")

                                                                     ' Each row becomes one period running from the
                                                                     ' document date to its end date. The period is
                                                                     ' marked closed only when its period status equals
                                                                     ' the closed dimension.
                                                                     For ix As Integer = 0 To t.RowCount - 1
                                                                         Dim status_id As Long = CLng(t.GetValue(ix, "FinancialDocument_Status_Dimension_ID"))
                                                                         Dim period_status_id As Long = CLng(t.GetValue(ix, "FinancialDocument_AccountingPeriod_Status_Dimension_ID"))

                                                                         r.Add(New AccountingPeriod(CDate(t.GetValue(ix, "FinancialDocument_Date")),
                                                                                                    CDate(t.GetValue(ix, "FinancialDocument_DateEnd")),
                                                                                                    period_status_id = Constants.Finance.Dimensions.AccountingPeriodStatusClosed.Id))
                                                                     Next
                                                                 End If
                                                                 Return r
                                                             End Function)

            Me.CompanyId = companyIdValue
        End Sub

    End Class

End Namespace
