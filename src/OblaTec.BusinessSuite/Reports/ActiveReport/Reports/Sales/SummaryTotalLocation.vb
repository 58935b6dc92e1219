' Chooses summary only, total below only, or both for sales report totals.
Namespace Reports.ActiveReport.Reports.Sales
    Public Enum SummaryTotalLocation
        SummaryOnly = 1
        TotalBelowOnly = 2
        SummaryWithTotalBelow = 3
    End Enum
End Namespace
