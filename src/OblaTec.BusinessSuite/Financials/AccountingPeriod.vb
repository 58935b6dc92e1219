' Holds one accounting period's start and end dates, with the time of day stripped, and whether
' the period is closed.
Namespace Financials
  Public Class AccountingPeriod
    Public ReadOnly DateStart As Date
    Public ReadOnly DateEnd As Date
    Public ReadOnly IsClosed As Boolean

    Friend Sub New(ByVal dateStart As Date, ByVal dateEnd As Date, ByVal isClosed As Boolean)
      Me.DateStart = dateStart.Date
      Me.DateEnd = dateEnd.Date
      Me.IsClosed = isClosed
    End Sub
  End Class

End Namespace
